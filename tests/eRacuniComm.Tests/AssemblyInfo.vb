' ERacuni, ERacuniSlanjeRacuna and MerTppApi share Module1's globals (kOpcijeTvrtka, kOpcijeLokalno),
' and Baza reaches Baza.db through Tipovi's one bOpcijeLokalno, so the tests run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

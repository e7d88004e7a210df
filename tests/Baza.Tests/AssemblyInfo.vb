' Baza reaches Baza.db through the one Tipovi.bOpcijeLokalno that each New OpcijeLokalno sets, so
' the tests, each with its own database, run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

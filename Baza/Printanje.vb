''' <summary>
''' The main program's printing class. eRacuniComm only keeps a field of this type (kPrintanje) and
''' calls nothing on it.
''' </summary>
Public Class Printanje
End Class

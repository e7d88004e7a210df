Imports System.IO

''' <summary>
''' Start of UpdateBaze.exe. BazaBackup sends UPDATE*0*firm id*database folder after a database
''' restore and RESTORE*data folder after a data folder restore, with spaces as &lt;SPACE&gt;. With no
''' argument the default data folder is brought up to date. The program ends when the work is done.
''' </summary>
Module Program

    Sub Main()
        Dim cmd As New System.Text.StringBuilder()
        For Each p As String In My.Application.CommandLineArgs
            cmd.Append(p.Replace("<SPACE>", " "))
        Next
        Dim polja() As String = cmd.ToString().Split("*"c)
        Dim installer As DatabaseSchemaInstaller
        Select Case polja(0)
            Case "UPDATE"
                installer = New DatabaseSchemaInstaller(CInt(polja(2)), polja(3))
            Case "RESTORE"
                installer = New DatabaseSchemaInstaller(0, polja(1))
                ' Each company keeps its Baza.db in a subfolder named by its ID.
                For Each firma As String In Directory.GetDirectories(polja(1))
                    Dim idFirme As Integer
                    If Integer.TryParse(Path.GetFileName(firma), idFirme) AndAlso File.Exists(Path.Combine(firma, "Baza.db")) Then
                        installer = New DatabaseSchemaInstaller(idFirme, firma)
                    End If
                Next
            Case ""
                installer = New DatabaseSchemaInstaller(0)
        End Select
    End Sub

End Module

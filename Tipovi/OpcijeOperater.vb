Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml
Imports System.Data.SQLite

''' <summary>
''' Opcije operatera prijavljenog u tvrtku, u tablici OpcijeOperater(IDTvrtka, IDOperater, Opcije)
''' baze Jezici.sqlite. Red s IDOperater = -1 vrijedi za operatera koji nema svoj red.
''' </summary>
Public Class OpcijeOperater
    ''' <summary>
    ''' Any custom attribute keeps a property out of saving and loading, so this flag is never
    ''' stored; while it is True, SpremiSettings returns False without writing anything.
    ''' </summary>
    <Category("READONLY")>
    Public Property Ucitavam As Boolean = False

    Public Sub New()
        ' The newest instance becomes the shared bOpcijeOperater that the other Tipovi classes
        ' read.
        bOpcijeOperater = Me
    End Sub

    Public Function UcitajOpcije() As Boolean
        Dim doc As New XmlDocument
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            Try
                con.Open()
                ' Descending order puts the operator's own row before the -1 row, so the -1 row is
                ' used only when the operator has none.
                Dim komanda As New SQLiteCommand("SELECT Opcije FROM OpcijeOperater WHERE IDTvrtka = @IDTvrtka AND IDOperater IN (@IDOperater, -1) ORDER BY IDOperater DESC LIMIT 1", con)
                komanda.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                komanda.Parameters.AddWithValue("@IDOperater", bOpcijeLokalno.IDOperater)
                Dim opcije = komanda.ExecuteScalar
                ' A missing or empty value, or any failure to open, query or parse, returns False
                ' with no property changed.
                If opcije Is Nothing OrElse opcije.ToString.Length = 0 Then Return False
                doc.LoadXml(opcije.ToString)
            Catch ex As Exception
                Return False
            End Try
        End Using
        Return UcitajXmlOpcije(doc)
    End Function

    ''' <summary>
    ''' With a file name the XML goes only to that file; otherwise it goes to the row for the
    ''' IDTvrtke and IDOperater held in bOpcijeLokalno.
    ''' </summary>
    Public Function SpremiSettings(Optional _FileName As String = Nothing) As Boolean
        If Ucitavam Then Return False
        Dim doc As New XmlDocument
        doc.LoadXml("<root><Opcije/></root>")
        Dim opcije = CType(doc.DocumentElement.FirstChild, XmlElement)
        For Each fi As PropertyInfo In Me.GetType().GetProperties()
            If Not fi.CanWrite OrElse fi.GetCustomAttributes(False).Length > 0 Then Continue For
            Select Case fi.PropertyType.ToString
                ' Stored as an OA currency integer, so 1.5 is written as 15000 and only four
                ' decimal places survive.
                Case "System.Decimal" : opcije.SetAttribute(fi.Name, Decimal.ToOACurrency(CDec(fi.GetValue(Me))).ToString)
                Case "System.DateTime" : opcije.SetAttribute(fi.Name, CDate(fi.GetValue(Me)).ToBinary.ToString)
                Case Else : opcije.SetAttribute(fi.Name, fi.GetValue(Me).ToString)
            End Select
        Next
        If _FileName IsNot Nothing Then
            Try
                doc.Save(_FileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If

        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            Try
                con.Open()
                Dim cmd As New SQLiteCommand("SELECT COUNT(*) FROM OpcijeOperater WHERE IDTvrtka = @IDTvrtka AND IDOperater = @IDOperater", con)
                cmd.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                cmd.Parameters.AddWithValue("@IDOperater", bOpcijeLokalno.IDOperater)
                ' The row count picks INSERT or UPDATE; both statements reuse the two parameters
                ' already added.
                If cmd.ExecuteScalar.ToString = "0" Then
                    cmd.CommandText = "INSERT INTO OpcijeOperater(IDTvrtka, IDOperater, Opcije) VALUES (@IDTvrtka, @IDOperater, @Opcije)"
                Else
                    cmd.CommandText = "UPDATE OpcijeOperater SET Opcije = @Opcije WHERE IDTvrtka = @IDTvrtka AND IDOperater = @IDOperater"
                End If
                cmd.Parameters.AddWithValue("@Opcije", doc.OuterXml)
                ' True only when exactly one row was written.
                Return cmd.ExecuteNonQuery = 1
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the root's first child, which is &lt;Opcije&gt; in XML from SpremiSettings, after
    ''' stepping over a leading declaration whose text matches exactly.
    ''' </summary>
    Private Shared Function OpcijeNode(xmlDok As XmlDocument) As XmlNode
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then Return xmlDok.ChildNodes(1).ChildNodes(0)
        Return xmlDok.ChildNodes(0).ChildNodes(0)
    End Function

    ''' <summary>
    ''' Same filter as SpremiSettings, so only attributes that could have been saved are read back.
    ''' </summary>
    Private Function SpremivoSvojstvo(naziv As String) As PropertyInfo
        Dim fi = Me.GetType().GetProperty(naziv)
        If fi Is Nothing OrElse Not fi.CanWrite OrElse fi.GetCustomAttributes(False).Length > 0 Then Return Nothing
        Return fi
    End Function

    ''' <summary>
    ''' True as soon as one attribute of the options node names a saveable property.
    ''' </summary>
    Public Function provjeriDatotekaImaOpcije(xmlDok As XmlDocument) As Boolean
        For Each attr As XmlAttribute In OpcijeNode(xmlDok).Attributes
            If SpremivoSvojstvo(attr.Name) IsNot Nothing Then Return True
        Next
        Return False
    End Function

    Public Function UcitajXmlOpcije(xmlDok As XmlDocument) As Boolean
        For Each attr As XmlAttribute In OpcijeNode(xmlDok).Attributes
            ' A value that fails to convert leaves only that property unchanged; the other
            ' attributes still load, and unknown names are skipped.
            Try
                Dim fi = SpremivoSvojstvo(attr.Name)
                If fi Is Nothing Then Continue For
                Select Case fi.PropertyType.ToString
                    ' Reverses the saving: 15000 becomes 1.5, and dates come back from their
                    ' ToBinary numbers.
                    Case "System.Decimal" : fi.SetValue(Me, Decimal.FromOACurrency(CLng(attr.Value)))
                    Case "System.DateTime" : fi.SetValue(Me, Date.FromBinary(CLng(attr.Value)))
                    Case Else : fi.SetValue(Me, Convert.ChangeType(attr.Value, fi.PropertyType))
                End Select
            Catch ex As Exception
            End Try
        Next
        ' Reached whenever the loop finishes, whatever was loaded.
        Return True
    End Function
End Class

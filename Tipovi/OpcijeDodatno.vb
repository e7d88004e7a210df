Imports System.Xml

''' <summary>
''' Opcije koje OpcijeTvrtka sprema kao zaseban element iza &lt;Opcije&gt;, nazvan po svojstvu
''' koje ih drži. Element nosi javna svojstva kao atribute; ako ga nema, vrijednosti ostaju.
''' </summary>
Public MustInherit Class OpcijeElement
    Public Sub WriteXml(doc As XmlDocument, naziv As String)
        Dim element = doc.CreateElement(naziv)
        For Each svojstvo In Me.GetType().GetProperties()
            If svojstvo.CanWrite AndAlso svojstvo.CanRead Then element.SetAttribute(svojstvo.Name, Convert.ToString(svojstvo.GetValue(Me), Globalization.CultureInfo.InvariantCulture))
        Next
        doc.DocumentElement.AppendChild(element)
    End Sub

    Public Sub ReadXml(doc As XmlDocument, naziv As String)
        Dim element = TryCast(doc.DocumentElement.SelectSingleNode(naziv), XmlElement)
        If element Is Nothing Then Return
        For Each atribut As XmlAttribute In element.Attributes
            Dim svojstvo = Me.GetType().GetProperty(atribut.Name)
            If svojstvo IsNot Nothing AndAlso svojstvo.CanWrite Then svojstvo.SetValue(Me, Convert.ChangeType(atribut.Value, svojstvo.PropertyType, Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub
End Class

''' <summary>Dodatne kolone artikala pri unosu ponude, računa i otpremnice.</summary>
Public Class DokumentUnosDodatno
    Inherits OpcijeElement
End Class

''' <summary>Opcije prelaska na euro.</summary>
Public Class OpcijeEuro
    Inherits OpcijeElement
End Class

' Holds per-company location records, loads and saves them inside a shared XML document keyed by
' company ID, and builds export file names from them. SidreneLokacijePostavke.Ucitaj reads the
' Tvrtka element whose ID matches into a bindable list. If there is no such element, it falls back
' to one location built from SidreneCijeneOpcije. SpremiXml validates that list, then rewrites
' only that company's element and returns the whole document. Each SidrenaLokacija joins its
' fields into a file name, passing every part through SiguranDioNaziva.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Xml

Public Class SidrenaLokacija
    Public Property Naziv As String = ""
    Public Property Oblik As String = "Prodavaonica"
    Public Property Oznaka As String = ""
    Public Property Adresa As String = ""
    Public Property PrefiksDatoteke As String = ""

    ''' <summary>
    ''' Cleans each part, then joins prefix, Oblik, Adresa, Oznaka, the number and the
    ''' yyyyMMdd_HHmmss timestamp with underscores, in that order; for example Oznaka "A/B" becomes
    ''' "A_B" because '/' is an invalid file name character, and an empty part leaves a double
    ''' underscore.
    ''' </summary>
    Public Function NazivDatoteke(brojPohrane As Long, vrijeme As DateTime, format As String) As String
        ' The comparison is exact, so only lowercase csv or xml pass; the same value becomes the
        ' extension.
        If format <> "csv" AndAlso format <> "xml" Then Throw New ArgumentException("Format mora biti csv ili xml.")
        Dim dijelovi = {PrefiksDatoteke, Oblik, Adresa, Oznaka, brojPohrane.ToString(CultureInfo.InvariantCulture), vrijeme.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)}
        For i = 0 To dijelovi.Length - 1 : dijelovi(i) = SiguranDioNaziva(dijelovi(i)) : Next
        Return String.Join("_", dijelovi) & "." & format
    End Function

    ''' <summary>
    ''' Null becomes empty, and every character reported by Path.GetInvalidFileNameChars is replaced
    ''' by an underscore, so the result never contains those characters but can still be empty.
    ''' </summary>
    Public Shared Function SiguranDioNaziva(vrijednost As String) As String
        Dim rezultat = If(vrijednost, "").Trim()
        For Each zabranjen In Path.GetInvalidFileNameChars()
			rezultat = rezultat.Replace(zabranjen, "_"c)
		Next
        ' Trailing dots and spaces are removed after replacement, so "  Dućan.. " ends as "Dućan".
        Return rezultat.TrimEnd("."c, " "c)
    End Function
End Class

Public Class SidreneLokacijePostavke
    Public Property ViseLokacija As Boolean
    ''' <summary>
    ''' ReadOnly, so callers and data bindings always share one list and edit its contents in place.
    ''' </summary>
    Public ReadOnly Property Lokacije As New BindingList(Of SidrenaLokacija)

    ''' <summary>
    ''' Throws if xml is not well-formed, since LoadXml parses it directly.
    ''' </summary>
    Public Shared Function Ucitaj(xml As String, idTvrtka As Integer, Optional opcije As SidreneCijeneOpcije = Nothing) As SidreneLokacijePostavke
        Dim rezultat As New SidreneLokacijePostavke()
        Dim doc As New XmlDocument() : doc.LoadXml(xml)
        Dim tvrtka = TryCast(doc.SelectSingleNode("/Lokacije/Tvrtka[@ID='" & idTvrtka.ToString(CultureInfo.InvariantCulture) & "']"), XmlElement)

        ' With no element for this company, a single location is built from the options only when
        ' they were saved (ID above zero) and oblik, oznaka and adresa are all filled; otherwise
        ' the result has no locations and ViseLokacija stays False.
        If tvrtka Is Nothing Then
            Dim postojeceOpcije = opcije IsNot Nothing AndAlso opcije.ID > 0
            If postojeceOpcije AndAlso Not String.IsNullOrWhiteSpace(opcije.SidreneOblikObjekta) AndAlso
               Not String.IsNullOrWhiteSpace(opcije.SidreneOznakaObjekta) AndAlso
               Not String.IsNullOrWhiteSpace(opcije.SidreneAdresaObjekta) Then
                rezultat.Lokacije.Add(New SidrenaLokacija() With {.Oblik = opcije.SidreneOblikObjekta, .Oznaka = opcije.SidreneOznakaObjekta, .Adresa = opcije.SidreneAdresaObjekta, .PrefiksDatoteke = "Cjenik"})
            End If
            Return rezultat
        End If

        ' Any Vise value other than exactly "1", including a missing attribute, reads as False.
        rezultat.ViseLokacija = tvrtka.GetAttribute("Vise") = "1"
		For Each node As XmlElement In tvrtka.SelectNodes("Lokacija")
			' GetAttribute yields an empty string for a missing attribute, so an absent Oblik
			' replaces the "Prodavaonica" default with empty text.
			rezultat.Lokacije.Add(New SidrenaLokacija() With {
				.Naziv = node.GetAttribute("Naziv"),
				.Oblik = node.GetAttribute("Oblik"),
				.Oznaka = node.GetAttribute("Oznaka"),
				.Adresa = node.GetAttribute("Adresa"),
				.PrefiksDatoteke = node.GetAttribute("PrefiksDatoteke")
			})
		Next
        Return rezultat
    End Function

    Public Function SpremiXml(xml As String, idTvrtka As Integer) As String
        ' All checks run before the XML is parsed or changed, so a failing list leaves the
        ' document untouched.
        If Lokacije.Count = 0 Then Throw New InvalidOperationException("Dodajte barem jednu lokaciju.")
        Dim oznake As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim prefiksi As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each lokacija In Lokacije
            If String.IsNullOrWhiteSpace(lokacija.Oblik) OrElse String.IsNullOrWhiteSpace(lokacija.Oznaka) OrElse
               String.IsNullOrWhiteSpace(lokacija.Adresa) OrElse String.IsNullOrWhiteSpace(lokacija.PrefiksDatoteke) Then
                Throw New InvalidOperationException("Za svaku lokaciju unesite oblik, oznaku, adresu i prefiks datoteke.")
            End If
            If lokacija.PrefiksDatoteke.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New InvalidOperationException("Prefiks datoteke sadrži nedopuštene znakove.")
            ' Uniqueness is case-insensitive after trimming, so "P1" and " p1" collide; prefixes
            ' follow the same rule.
            If Not oznake.Add(lokacija.Oznaka.Trim()) OrElse Not prefiksi.Add(lokacija.PrefiksDatoteke.Trim()) Then
                Throw New InvalidOperationException("Oznake lokacija i prefiksi datoteka moraju biti jedinstveni unutar tvrtke.")
            End If
        Next

        Dim doc As New XmlDocument() : doc.LoadXml(xml)
        Dim tvrtka = doc.SelectSingleNode("/Lokacije/Tvrtka[@ID='" & idTvrtka.ToString(CultureInfo.InvariantCulture) & "']")
        ' The old element is dropped and a new one is appended at the end of the root, so saving
        ' moves this company after the others while their elements stay unchanged.
        If tvrtka IsNot Nothing Then doc.DocumentElement.RemoveChild(tvrtka)

        Dim element As XmlElement = doc.CreateElement("Tvrtka")
        element.SetAttribute("ID", idTvrtka.ToString(CultureInfo.InvariantCulture))
        ' Vise is saved as "1" when ViseLokacija is True, else as "0".
        element.SetAttribute("Vise", If(ViseLokacija, "1", "0"))
        doc.DocumentElement.AppendChild(element)
		' Values are trimmed on write, matching the trimmed form used by the uniqueness checks
		' above.
		For Each izvor In Lokacije
			Dim l As XmlElement = doc.CreateElement("Lokacija")
			l.SetAttribute("Naziv", izvor.Naziv.Trim())
			l.SetAttribute("Oblik", izvor.Oblik.Trim())
			l.SetAttribute("Oznaka", izvor.Oznaka.Trim())
			l.SetAttribute("Adresa", izvor.Adresa.Trim())
			l.SetAttribute("PrefiksDatoteke", izvor.PrefiksDatoteke.Trim())
			element.AppendChild(l)
		Next
		' Returns the whole document, not only this company's element, for the caller to store.
		Return doc.OuterXml
    End Function

    Public Function IzvozniProfili(opcije As SidreneCijeneOpcije) As List(Of SidrenaLokacija)
		' A new list over the same location objects: adding or removing items in it does not touch
		' Lokacije, but editing an item does.
		Return New List(Of SidrenaLokacija)(Lokacije)
    End Function

End Class

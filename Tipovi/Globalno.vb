Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Opcije koje je program zadnje stvorio; postavljaju ih konstruktori OpcijeTvrtka, OpcijeLokalno
''' i OpcijeOperater, a čitaju ih ostale klase Tipova.
''' </summary>
Public Module Globalno
    Public bOpcijeTvrtka As OpcijeTvrtka
    Public bOpcijeLokalno As OpcijeLokalno
    Public bOpcijeOperater As OpcijeOperater

    Public Function FontUcitajFont(s As String) As Drawing.Font
        Return CType(New Drawing.FontConverter().ConvertFromInvariantString(s), Drawing.Font)
    End Function

    Public Function FontDajFontString(f As Drawing.Font) As String
        Return New Drawing.FontConverter().ConvertToInvariantString(f)
    End Function
End Module

Public Module eRacunProviderExtensions
    ''' <summary>Tekst iz Description atributa, onaj koji se sprema u OpcijeTvrtka.eProvider.</summary>
    <Extension()>
    Public Function GetDescription(provider As eRacunProvider) As String
        Dim polje = GetType(eRacunProvider).GetField(provider.ToString())
        Dim opis = If(polje Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(polje, GetType(DescriptionAttribute)), DescriptionAttribute))
        Return If(opis Is Nothing, provider.ToString(), opis.Description)
    End Function
End Module

Public Module eRacunProviderHelper
    ''' <summary>Vrijednost eProvider kada posrednik nije odabran.</summary>
    Public ReadOnly DefaultValue As String = eRacunProvider.NijeOdabrano.GetDescription()
End Module

''' <summary>
''' Povratno kodiranje lozinki i ključeva u opcijama i u tablici Operateri, određeno ključem.
''' Izlaz su heksadecimalne znamenke, pa stoji u XML atributu bez escapiranja.
''' </summary>
Public Class Encoder
    Private ReadOnly _kljuc As Byte()

    Public Sub New(kljuc As String)
        _kljuc = Text.Encoding.UTF8.GetBytes(If(kljuc, String.Empty))
        If _kljuc.Length = 0 Then _kljuc = New Byte() {0}
    End Sub

    Public Function EnigmaEncrypt(s As String) As String
        Dim ulaz = Text.Encoding.UTF8.GetBytes(If(s, String.Empty))
        Dim izlaz As New Text.StringBuilder(ulaz.Length * 2)
        For i = 0 To ulaz.Length - 1
            izlaz.Append(((ulaz(i) + CInt(_kljuc(i Mod _kljuc.Length)) + i) And 255).ToString("X2"))
        Next
        Return izlaz.ToString()
    End Function

    Public Function EnigmaDecrypt(s As String) As String
        Dim ulaz = If(s, String.Empty)
        Dim izlaz(ulaz.Length \ 2 - 1) As Byte
        For i = 0 To izlaz.Length - 1
            izlaz(i) = CByte((Convert.ToInt32(ulaz.Substring(i * 2, 2), 16) - _kljuc(i Mod _kljuc.Length) - i) And 255)
        Next
        Return Text.Encoding.UTF8.GetString(izlaz)
    End Function
End Class

Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>
''' Reprezentuje list dokumentu aplikace Excel.
''' </summary>
<Description("Reprezentuje list dokumentu aplikace Excel.")>
Public Class Worksheet
    Inherits ChildObjectWrapperBase

    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="nativeWorksheet">Nativni (COM+) objekt listu dokumentu.</param>
    ''' <param name="rootObject">Koren objektu, tedy prave herni/hlavni aplikace.</param>
    <Description("Konstruktor.")>
    Friend Sub New(<Description("Nativni (COM+) objekt listu dokumentu.")> ByVal nativeWorksheet As Object, ByVal rootObject As RootObjectWrapperBase)
        MyBase.New(nativeWorksheet, rootObject)
    End Sub

    ''' <summary>
    ''' Nastavuje / vraci nazev listu.
    ''' </summary>
    <Description("Nastavuje / vraci nazev listu.")>
    Public Property Name() As String
        Get
            ' The member is resolved at run time through late binding, so a misspelled member
            ' name fails only when this line runs.
            Return WrappedObject.Name
        End Get
        Set(ByVal value As String)
            ' Excel raises an error for a name that is already used by another sheet in the
            ' workbook, is longer than 31 characters or contains characters not allowed in
            ' sheet names.
            WrappedObject.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Vraci vyber sloupcu z listu.
    ''' </summary>
    <Description("Vraci vyber sloupcu z listu.")>
    Public ReadOnly Property Columns() As Range
        Get
            Dim nativeRange = WrappedObject.Columns

            ' A new wrapper is created on every access and nothing is cached, so two reads
            ' give two distinct Range objects.
            Return New Range(nativeRange, MyBase.RootObject)
        End Get
    End Property

    ''' <summary>
    ''' Vraci vyber radku z listu.
    ''' </summary>
    <Description("Vraci vyber radku z listu.")>
    Public ReadOnly Property Rows() As Range
        Get
            Dim nativeRange = WrappedObject.Rows

            Return New Range(nativeRange, MyBase.RootObject)
        End Get
    End Property

    ''' <summary>
    ''' Vraci obdelnikovy vyber, ve kterem je veskery obsah listu.
    ''' </summary>
    <Description("Vraci obdelnikovy vyber, ve kterem je veskery obsah listu.")>
    Public ReadOnly Property UsedRange() As Range
        Get
            ' The used rectangle starts at the first used cell, not necessarily at A1.
            Dim nativeRange = WrappedObject.UsedRange

            Return New Range(nativeRange, MyBase.RootObject)
        End Get
    End Property

    ''' <summary>
    ''' Vraci vyber podle zadaneho rozsahu.
    ''' </summary>
    ''' <param name="cell1">Nazev pole. Napr. "C4".</param>
    <Description("Vraci vyber podle zadaneho rozsahu.")>
    Public Function GetRange(<Description("Nazev pole. Napr. ""C4"".")> ByVal cell1 As String) As Range
        ' Takes an A1-style reference: a single cell such as "C4" or a whole area such as
        ' "B2:F15".
        Dim nativeRange = WrappedObject.Range(cell1)

        Return New Range(nativeRange, MyBase.RootObject)
    End Function

    ''' <summary>
    ''' Vraci vyber podle zadaneho rozsahu.
    ''' </summary>
    ''' <param name="cell1">Nazev pocatecniho pole. Napr. "B2".</param>
    ''' <param name="cell2">Nazev koncoveho pole. Napr. "F15".</param>
    <Description("Vraci vyber podle zadaneho rozsahu.")>
    Public Function GetRange(<Description("Nazev pocatecniho pole. Napr. ""B2"".")> ByVal cell1 As String, <Description("Nazev koncoveho pole. Napr. ""F15"".")> ByVal cell2 As String) As Range
        ' The result is the rectangle spanned by both corners, e.g. "B2" and "F15" give 14
        ' rows by 5 columns.
        Dim nativeRange = WrappedObject.Range(cell1, cell2)

        Return New Range(nativeRange, MyBase.RootObject)
    End Function

    ''' <summary>
    ''' Odstrani list z dokumentu.
    ''' </summary>
    <Description("Odstrani list z dokumentu.")>
    Public Sub Delete()
        ' This wrapper still holds the native sheet afterwards, so it must not be used again.
        WrappedObject.Delete()
    End Sub

End Class

Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>
''' Reprezentuje kolekci dokumentu aplikace Excel.
''' </summary>
<Description("Reprezentuje kolekci dokumentu aplikace Excel.")>
Public Class Workbooks
    Inherits CollectionWrapperBase

    ''' <summary>
    ''' Kontruktor.
    ''' </summary>
    ''' <param name="nativeWorkbooks">Nativni (COM+) objekt kolekce.</param>
    ''' <param name="rootObject">Koren objektu, tedy prave herni/hlavni aplikace.</param>
    <Description("Kontruktor.")>
    Friend Sub New(<Description("Nativni (COM+) objekt kolekce.")> ByVal nativeWorkbooks As Object, ByVal rootObject As RootObjectWrapperBase)
        MyBase.New(nativeWorkbooks, rootObject)
    End Sub

    ''' <summary>
    ''' Vrati wrapper objekt pro nativni (COM+) instanci.
    ''' </summary>
    ''' <param name="nativeItem">Nativni (COM+) objekt.</param>
    <Description("Vrati wrapper objekt pro nativni (COM+) instanci.")>
    Protected Overrides Function WrapItem(<Description("Nativni (COM+) objekt.")> ByVal nativeItem As Object) As IWrapper
        ' Every native item passed here becomes a new Workbook wrapper with the same root as
        ' the collection.
        Return New Workbook(nativeItem, MyBase.RootObject)
    End Function


    ''' <summary>
    ''' Vytvori a vrati novy dokument aplikace Excel.
    ''' </summary>
    <Description("Vytvori a vrati novy dokument aplikace Excel.")>
    Public Function Add() As Workbook
        ' Excel creates a new blank workbook, which becomes a member of this collection.
        Dim native = WrappedObject.Add

        Return New Workbook(native, MyBase.RootObject)
    End Function

    ''' <summary>
    ''' Zavre dokumenty.
    ''' </summary>
    <Description("Zavre dokumenty.")>
    Public Sub Close()
        ' Closes every open workbook, and Excel prompts for each one that has unsaved changes.
        WrappedObject.Close()
    End Sub

    ''' <summary>
    ''' Otevre a vrati dokument aplikace Excel z vybraneho souboru.
    ''' </summary>
    ''' <param name="filename">Cesta k souboru s dokumentem.</param>
    <Description("Otevre a vrati dokument aplikace Excel z vybraneho souboru.")>
    Public Function Open(<Description("Cesta k souboru s dokumentem.")> ByVal filename As String) As Workbook
        ' Excel raises an error when the file cannot be found or opened.
        Dim native = WrappedObject.Open(filename)

        ' Each call builds a new wrapper, so opening yields an object distinct from any
        ' wrapper obtained through the collection.
        Return New Workbook(native, MyBase.RootObject)
    End Function

End Class

Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>
''' Reprezentuje dokument aplikace Excel.
''' </summary>
<Description("Reprezentuje dokument aplikace Excel.")>
Public Class Workbook
    Inherits ChildObjectWrapperBase

    ''' <summary>
    ''' Objekt pouzivany jako wrapper nad nativni (COM+) kolekci Worksheets.
    ''' </summary>
    <Description("Objekt pouzivany jako wrapper nad nativni (COM+) kolekci Worksheets.")>
    Private m_WrappedWorksheets As Worksheets

    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="nativeWorkbook">Nativni (COM+) objekt dokumentu.</param>
    ''' <param name="rootObject">Koren objektu, tedy prave herni/hlavni aplikace.</param>
    <Description("Konstruktor.")>
    Friend Sub New(<Description("Nativni (COM+) objekt dokumentu.")> ByVal nativeWorkbook As Object, ByVal rootObject As RootObjectWrapperBase)
        MyBase.New(nativeWorkbook, rootObject)
    End Sub

    ''' <summary>
    ''' Nazev dokumentu.
    ''' </summary>
    <Description("Nazev dokumentu.")>
    Public Property Name() As String
        Get
            Return WrappedObject.Name
        End Get
        Set(ByVal value As String)
            WrappedObject.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Kolekce listu dokumentu.
    ''' </summary>
    <Description("Kolekce listu dokumentu.")>
    Public ReadOnly Property Worksheets() As Worksheets
        Get
            ' The wrapper is created on first access and then reused, so every call returns
            ' the same Worksheets instance for this workbook.
            If m_WrappedWorksheets Is Nothing Then
                Dim native = WrappedObject.Worksheets

                m_WrappedWorksheets = New Worksheets(native, MyBase.RootObject)
            End If

            Return m_WrappedWorksheets
        End Get
    End Property


    ''' <summary>
    ''' Ulozi dokument.
    ''' </summary>
    <Description("Ulozi dokument.")>
    Public Sub Save()
        WrappedObject.Save()
    End Sub

    ''' <summary>
    ''' Ulozi dokument do vybraneho souboru.
    ''' </summary>
    ''' <param name="filename">Soubor do ktereho se dokument ulozi.</param>
    <Description("Ulozi dokument do vybraneho souboru.")>
    Public Sub SaveAs(ByVal filename As String)
        ' Only the file name is passed, so Excel's defaults apply to the file format and all
        ' other SaveAs options.
        WrappedObject.SaveAs(filename)
    End Sub

    ''' <summary>
    ''' Zavre dokument.
    ''' </summary>
    <Description("Zavre dokument.")>
    Public Sub Close()
        ' With unsaved changes and no argument, Excel asks the user whether to save.
        WrappedObject.Close()
    End Sub

    ''' <summary>
    ''' Zavre dokument.
    ''' </summary>
    ''' <param name="saveChanges">Pokud true, tak se pred zavrením uloží zmeny v dokumentu.</param>
    <Description("Zavre dokument.")>
    Public Sub Close(<Description("Pokud true, tak se pred zavrenim ulozi zmeny v dokumentu.")> ByVal saveChanges As Boolean)
        ' False closes without saving and discards unsaved changes. True saves to the current
        ' file.
        WrappedObject.Close(saveChanges)
    End Sub

    ''' <summary>
    ''' Zavre dokument.
    ''' </summary>
    ''' <param name="saveChanges">Pokud true, tak se pred zavrenim ulozi zmeny v dokumentu.</param>
    ''' <param name="filename">Soubor do ktereho se ulozi zmeny v dokumentu.</param>
    <Description("Zavre dokument.")>
    Public Sub Close(<Description("Pokud true, tak se pred zavrenim ulozi zmeny v dokumentu.")> ByVal saveChanges As Boolean, <Description("Cilovy soubor pro ulozeni zmen v dokumentu.")> ByVal filename As String)
        ' The file name is used only when saveChanges is True.
        WrappedObject.Close(saveChanges, filename)
    End Sub

End Class

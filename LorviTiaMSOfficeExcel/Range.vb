Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>
''' Reprezentuje vyber poli na listu.
''' </summary>
<Description("Reprezentuje vyber poli na listu.")>
Public Class Range
    Inherits ChildObjectWrapperBase

    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="nativeRange">Nativni (COM+) objekt vyberu.</param>
    ''' <param name="rootObject">Koren objektu, tedy prave herni/hlavni aplikace.</param>
    <Description("Konstruktor.")>
    Friend Sub New(<Description("Nativni (COM+) objekt vyberu.")> ByVal nativeRange As Object, ByVal rootObject As RootObjectWrapperBase)
        MyBase.New(nativeRange, rootObject)
    End Sub

    ''' <summary>
    ''' Hodnoty ve vyberu. Nejcasteji vraci dvojrozmerne pole.
    ''' </summary>
    <Description("Hodnoty ve vyberu. Nejcasteji vraci dvojrozmerne pole.")>
    Public Property Value() As Object
        Get
            ' A single cell gives a scalar, or Nothing when the cell is empty. A multi-cell
            ' range gives a two-dimensional array with lower bounds of 1.
            Dim hodnota = WrappedObject.Value

            ' An empty single cell yields Nothing, and calling GetType on it would throw.
            If hodnota IsNot Nothing Then
                Dim typ = hodnota.GetType

                ' Any array result, whatever its rank, goes through the conversion, while
                ' scalars are returned unchanged.
                If typ Is GetType(Array) Or typ.IsSubclassOf(GetType(Array)) Then
                    ' Callers index from zero, e.g. A1:B3 comes from Excel with bounds (1 To
                    ' 3, 1 To 2) and is returned as (0 To 2, 0 To 1).
                    hodnota = WrapperSettings.CorrectArrayToZeroBased(DirectCast(hodnota, Array))
                End If
            End If

            Return hodnota
        End Get
        Set(ByVal value As Object)
            ' A scalar is written to every cell of the range. A two-dimensional array is
            ' written cell by cell and should match the range's shape.
            WrappedObject.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Hodnoty ve vyberu. Nejcasteji vraci dvojrozmerne pole.
    ''' </summary>
    <Description("Hodnoty ve vyberu. Nejcasteji vraci dvojrozmerne pole.")>
    Public Property Value2() As Object
        Get
            ' Unlike Value, Excel returns dates and currency here as plain Double values.
            Dim hodnota = WrappedObject.Value2

            If hodnota IsNot Nothing Then
                Dim typ = hodnota.GetType

                If typ Is GetType(Array) Or typ.IsSubclassOf(GetType(Array)) Then
                    hodnota = WrapperSettings.CorrectArrayToZeroBased(DirectCast(hodnota, Array))
                End If
            End If

            Return hodnota
        End Get
        Set(ByVal value As Object)
            WrappedObject.Value2 = value
        End Set
    End Property

    ''' <summary>
    ''' Nastavuje / vraci vypocotvy vyraz vyberu.
    ''' </summary>
    <Description("Nastavuje / vraci vypocotvy vyraz vyberu.")>
    Public Property Formula() As Object
        Get
            ' For a single cell this is the formula text, or the constant when the cell holds
            ' no formula.
            Return WrappedObject.Formula
        End Get
        Set(ByVal value As Object)
            WrappedObject.Formula = value
        End Set
    End Property

    ''' <summary>
    ''' Vraci vyber sloupcu z vyberu.
    ''' </summary>
    <Description("Vraci vyber sloupcu z vyberu.")>
    Public ReadOnly Property Columns() As Range
        Get
            Dim nativeRange = WrappedObject.Columns

            Return New Range(nativeRange, MyBase.RootObject)
        End Get
    End Property

    ''' <summary>
    ''' Vraci radky vyberu.
    ''' </summary>
    <Description("Vraci radky vyberu.")>
    Public ReadOnly Property Rows() As Range
        Get
            Dim native = WrappedObject.Rows

            Return New Range(native, MyBase.RootObject)
        End Get
    End Property

    ''' <summary>
    ''' Vraci pocet polozek ve vyberu.
    ''' </summary>
    <Description("Vraci pocet polozek ve vyberu.")>
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts cells, but on a range taken from Columns or Rows it counts columns or
            ' rows.
            Return WrappedObject.Count
        End Get
    End Property

    ''' <summary>
    ''' Vrati novy objekt Range se zmenenymi vybranymi bunkami.
    ''' </summary>
    <Description("Vrati novy objekt Range se zmenenymi vybranymi bunkami.")>
    Public Function Resize(ByVal pocetRadek As Integer, ByVal pocetSloupcu As Integer) As Range
        ' The top-left cell stays fixed, e.g. a range at B2 resized to 3 rows and 2 columns
        ' becomes B2:C4.
        Dim native = WrappedObject.Resize(pocetRadek, pocetSloupcu)

        Return New Range(native, MyBase.RootObject)
    End Function

    ''' <summary>
    ''' Vrati novy objekt Range se zmenenymi vybranymi bunkami.
    ''' </summary>
    <Description("Vrati novy objekt Range se zmenenymi vybranymi bunkami.")>
    Public Function Resize(ByVal pocetRadek As Integer) As Range
        ' Only the row count changes, and the column count stays as it was.
        Dim native = WrappedObject.Resize(pocetRadek)

        Return New Range(native, MyBase.RootObject)
    End Function

End Class

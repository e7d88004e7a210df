Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>
''' Reprezentuje objekt aplikace Excel.
''' </summary>
<Description("Reprezentuje objekt aplikace Excel.")>
Public Class Application
    Inherits ApplicationWrapperBase
    Implements IDisposable

    ''' <summary>
    ''' Objekt pouzivany jako wrapper nad nativni kolekci Workbooks.
    ''' </summary>
    <Description("Objekt pouzivany jako wrapper nad nativni kolekci Workbooks.")>
    Private m_WrappedWorkbooks As Workbooks

    ''' <summary>
    ''' Vytvori novou aplikaci Excel.
    ''' </summary>
    <Description("Vytvori novou aplikaci Excel.")>
    Public Shared Function CreateApplication() As Application
        ' Starts a new Excel process through its ProgID, and fails if Excel is not registered
        ' on the machine.
        Dim native = CreateObject("Excel.Application")

        ' Ensures a wrapper is never built around a null native object.
        If native Is Nothing Then
            Throw New InvalidProgramException("Excel.Application object was not created.")
        End If

        ' The caller owns the returned object, which implements IDisposable.
        Return New Application(native)
    End Function


    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="nativeApplication">Nativni (COM+) objekt aplikace Excel.</param>
    <Description("Konstruktor.")>
    Public Sub New(<Description("Nativni (COM+) objekt aplikace Excel.")> ByVal nativeApplication As Object)
        ' Being public, this constructor also lets callers wrap an Excel instance they already
        ' hold.
        MyBase.New(nativeApplication)
    End Sub

    ''' <summary>
    ''' Kolekce otevrenych dokumentu v aplikaci.
    ''' </summary>
    ''' <remarks>
    ''' Vraci wrapper nad vnitrni kolekci, jejiz prvky jsou wrapovany.
    ''' </remarks>
    <Description("Kolekce otevrenych dokumentu v aplikaci.")>
    Public ReadOnly Property Workbooks() As Workbooks
        Get
            ' Created once and reused. Me is passed as the root, so every workbook, sheet and
            ' range reached from here shares this application.
            If m_WrappedWorkbooks Is Nothing Then
                Dim native = WrappedObject.Workbooks

                m_WrappedWorkbooks = New Workbooks(native, Me)
            End If

            Return m_WrappedWorkbooks
        End Get
    End Property


End Class

' Wraps a native Excel worksheet collection so that each item it yields, and each sheet it adds,
' comes back as a Worksheet sharing this collection's root object.
Imports System.ComponentModel
Imports LorviTia.MSOffice.Common

''' <summary>Reprezentuje nativni (COM+) kolekci listu dokumentu aplikace Excel.</summary>
<Description("Reprezentuje nativni (COM+) kolekci listu dokumentu aplikace Excel.")> _
Public Class Worksheets
  Inherits CollectionWrapperBase

  ''' <summary>Konstruktor.</summary>
  ''' <param name="nativeWorksheets">Nativni (COM+) objekt kolekce listu dokumentu.</param>
  <Description("Konstruktor.")> _
  Friend Sub New(<Description("Nativni (COM+) objekt kolekce listu dokumentu.")> ByVal nativeWorksheets As Object, ByVal rootObject As RootObjectWrapperBase)
    MyBase.New(nativeWorksheets, rootObject)
  End Sub
  Protected Overrides Function WrapItem(ByVal nativeItem As Object) As IWrapper
    ' Null items are rejected so a Worksheet is never built around a missing native object.
    If nativeItem Is Nothing Then Throw New ArgumentNullException("nativeItem")
    Return New Worksheet(nativeItem, Me.RootObject)
  End Function
  Public Function Add() As Worksheet
    Dim result As Object
    ' Late-bound call with no arguments on the wrapped native collection; the new native sheet is
    ' wrapped with the same root object that WrapItem uses.
    result = WrappedObject.Add()
    Return New Worksheet(result, Me.RootObject)
  End Function
End Class

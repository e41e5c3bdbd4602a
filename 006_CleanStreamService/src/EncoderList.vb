' Extends List to raise OnAdd just before each Add, and Empty when Remove leaves no items or when
' Clear is called, before the list empties.
Imports System.Collections.Generic
Imports System.Linq
Public Class EncoderList(Of T)
    Inherits List(Of T)

    Public Event OnAdd As EventHandler
    Public Event Empty As EventHandler

    Public Shadows Sub Add(item As T)
        RaiseEvent OnAdd(Me, Nothing)
        MyBase.Add(item)
    End Sub

    Public Shadows Sub Remove(item As T)
        MyBase.Remove(item)
        If Me.Count < 1 Then RaiseEvent Empty(Me, Nothing)
    End Sub

    Public Shadows Sub Clear()
        RaiseEvent Empty(Me, Nothing)
        MyBase.Clear()
    End Sub

End Class

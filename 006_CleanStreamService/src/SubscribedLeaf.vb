''' <summary>
''' Pairs a delay unit with a control value, both set at construction.
''' </summary>
Public Class SubscribedLeaf
    Public delayunit As Integer
    Public control As Integer
    Public Sub New(ByVal unit As Integer, ByVal control As Integer)
        delayunit = unit
        ' Me is required because the control parameter shadows the field.
        Me.control = control
    End Sub

End Class

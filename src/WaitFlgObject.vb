''' <summary>
''' Wraps one public integer flag, starting at zero, in a reference type.
''' </summary>
Public Class WaitFlgObject
    Public Flg As Integer = 0
End Class

''' <summary>
''' A symbol lookup that waits for its reply: id is the lookup's ID, reqtype what to do with the
''' contract found, and Symbol, DataType and TargetDate the data request that reqtype 5 makes.
''' </summary>
Public Class reqObject
    Public id As Integer
    Public reqtype As Integer
    Public Symbol As String
    Public DataType As Integer
    Public TargetDate As Double
End Class

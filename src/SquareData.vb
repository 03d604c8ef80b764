''' <summary>
''' One frame as an entry of squares.json: its id, its bounds and whether it is shown.
''' </summary>
Public Class SquareData
    Public Property Id As String
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property IsVisible As Boolean
End Class

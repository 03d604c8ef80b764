''' <summary>
''' Holds an integer x and y coordinate, which the constructor sets together.
''' </summary>
Friend Structure W32POINT
    Public x As Integer
    Public y As Integer
    Sub New(ByVal x As Integer, ByVal y As Integer)
        Me.x = x
        Me.y = y
    End Sub
End Structure

''' <summary>
''' Holds an integer width cx and height cy, which the constructor sets together.
''' </summary>
Friend Structure W32SIZE
    Public cx As Integer
    Public cy As Integer
    Sub New(ByVal cx As Integer, ByVal cy As Integer)
        Me.cx = cx
        Me.cy = cy
    End Sub
End Structure

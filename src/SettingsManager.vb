Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Keeps every frame as one JSON list in squares.json, inside the per-user application data folder.
''' </summary>
Public Class SettingsManager
    Private ReadOnly _settingsPath As String
    ' Set when the last load found a file it could not read, so that no save overwrites it.
    Private _unreadable As Boolean

    Sub New()
        Dim appFolder = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "SquareGuide")
        ' Does nothing if the folder already exists.
        Directory.CreateDirectory(appFolder)
        _settingsPath = Path.Combine(appFolder, "squares.json")
    End Sub

    Public Function LoadAllSquares() As Dictionary(Of String, SquareData)
        _unreadable = False
        If Not File.Exists(_settingsPath) Then
            Return New Dictionary(Of String, SquareData)()
        End If

        Try
            Dim json = File.ReadAllText(_settingsPath, Text.Encoding.UTF8)
            ' Matches property names regardless of their casing.
            Dim options = New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
            Dim list = JsonSerializer.Deserialize(Of List(Of SquareData))(json, options)
            Dim result = New Dictionary(Of String, SquareData)()
            If list IsNot Nothing Then
                For Each item In list
                    ' Entries with an empty or null Id are dropped. For duplicate ids, the later
                    ' entry wins.
                    If Not String.IsNullOrEmpty(item.Id) Then
                        result(item.Id) = item
                    End If
                Next
            End If
            Return result
        Catch ex As Exception
            _unreadable = True
            Return New Dictionary(Of String, SquareData)()
        End Try
    End Function

    ''' <summary>
    ''' Reads, changes and rewrites the whole file on every call, replacing any entry with the same
    ''' id. A file that cannot be read is left as it is.
    ''' </summary>
    Public Sub SaveSquare(id As String, data As SquareData)
        Dim all = LoadAllSquares()
        all(id) = data
        WriteAll(all)
    End Sub

    Public Sub RemoveSquare(id As String)
        Dim all = LoadAllSquares()
        all.Remove(id)
        WriteAll(all)
    End Sub

    Private Sub WriteAll(all As Dictionary(Of String, SquareData))
        If _unreadable Then Return
        Try
            Dim list = New List(Of SquareData)(all.Values)
            Dim options = New JsonSerializerOptions() With {.WriteIndented = True}
            Dim json = JsonSerializer.Serialize(list, options)
            File.WriteAllText(_settingsPath, json, Text.Encoding.UTF8)
        Catch ex As Exception
            ' 保存失敗は静かに無視
        End Try
    End Sub

End Class

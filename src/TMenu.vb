''' <summary>
''' An in-game menu: a title over named items, each with a caption and a value. While it is on,
''' Up/Down move the selection and Enter selects; selecting an item named "close" closes it.
''' </summary>
Public Class TMenu
    Public Enum menuResult
        none
        selectItem
    End Enum

    Public Class menuItem
        Public name As String
        Public caption As String
        Public value As String
    End Class

    Public bMenuOn As Boolean = False
    Private title As String
    Private items As New List(Of menuItem)
    Private selected As Integer = 0

    Public Sub New(pTitle As String)
        title = pTitle
    End Sub

    Public Sub addItem(name As String, caption As String, value As String)
        items.Add(New menuItem With {.name = name, .caption = caption, .value = value})
    End Sub

    Public ReadOnly Property selectedItem As menuItem
        Get
            Return items(selected)
        End Get
    End Property

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    ' No item of these menus asks for text.
    Public Function userInputInProgress() As Boolean
        Return False
    End Function

    Public Function keyDown(key As Keys) As menuResult
        If Not bMenuOn Then
            Return menuResult.none
        End If
        If key = Keys.Up Then
            selected = (selected + items.Count - 1) Mod items.Count
        ElseIf key = Keys.Down Then
            selected = (selected + 1) Mod items.Count
        ElseIf key = Keys.Enter Then
            If selectedItem.name = "close" Then
                closeMenu()
            End If
            Return menuResult.selectItem
        End If
        Return menuResult.none
    End Function

    ' The title, then the items, the selected one marked.
    Public Sub menuTick()
        If Not bMenuOn Then
            Return
        End If
        drawText(title, 40, Color.White)
        For i As Integer = 0 To items.Count - 1
            Dim text As String = items(i).caption
            If items(i).value <> "" Then
                text &= ": " & items(i).value
            End If
            If i = selected Then
                drawText("> " & text, 80 + i * 30, Color.Yellow)
            Else
                drawText(text, 80 + i * 30, Color.White)
            End If
        Next
    End Sub

    Private Sub drawText(text As String, y As Integer, col As Color)
        Dim t As New UIText(text, New Point(40, y), 0.4, col, 0, False)
        t.Draw()
    End Sub
End Class

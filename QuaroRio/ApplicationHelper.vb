''' <summary>
''' Reports whether a form's top-left corner, or any point, falls inside some monitor's working
''' area, and defines SettingsItem, a plain record of a named setting string with two flags.
''' </summary>
Module ApplicationHelper

    Public Function IsOnScreen(ByVal form As Form) As Boolean
        ' Only the top-left corner is tested, so a form mostly off-screen still counts as on
        ' screen when that corner is visible.
        Return IsOnScreen(form.Location)
    End Function

    Public Function IsOnScreen(ByVal location As Point) As Boolean

        For Each currentScreen As Screen In Screen.AllScreens
            If currentScreen.WorkingArea.Contains(location) Then
                Return True
            End If
        Next

        Return False
    End Function

End Module

Class SettingsItem
    Friend Name As String
    Friend Value As String
    Friend Roamer As Boolean
    Friend Remove As Boolean
End Class

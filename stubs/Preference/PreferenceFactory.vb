' Stand-in for the platform's preference assembly, which is not had here. A section's preferences
' are read, on each call, from App_Data/<sectionID>.txt in the application's folder, one key=value
' a line; without that file there are none and the editor's style governs.
Namespace GTP.Services.Preference

    Public Class PlatPreference
        Public ReadOnly Property SectionPreferences As New List(Of KeyValuePair(Of String, String))
    End Class

    Public Class PreferenceFactory
        Public Shared Function GetPlatPreference(ByVal sectionID As String) As PlatPreference
            Try
                Dim sFile As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", sectionID & ".txt")
                If Not File.Exists(sFile) Then Return Nothing
                Dim oPreference As New PlatPreference()
                For Each sLine As String In File.ReadAllLines(sFile)
                    Dim p As Integer = sLine.IndexOf("="c)
                    If p > 0 Then
                        oPreference.SectionPreferences.Add(New KeyValuePair(Of String, String)(sLine.Substring(0, p).Trim(), sLine.Substring(p + 1).Trim()))
                    End If
                Next
                Return oPreference
            Catch
                Return Nothing
            End Try
        End Function
    End Class

End Namespace

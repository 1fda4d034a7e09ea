Imports System.Reflection
Imports System.IO

''' <summary>
''' Fetches a preference configuration object for a section through late binding: Init loads an
''' assembly into the current AppDomain, finds a factory type and invokes its GetPlatPreference with
''' the section ID. The result and an error code are cached in fields. GeteWebEditorPreference
''' triggers Init and returns the cached object, or Nothing plus the code.
''' </summary>
Public Class Preference

    Private Const PREFERENCE                As String = "GTP.Services.Preference"
    Private Const PREFERENCE_INTERFACE      As String = "GTP.Services.Preference.Interface"
    Private Const PREFERENCE_FACTORY        As String = "GTP.Services.Preference.PreferenceFactory"
    Private Const GET_PLAT_PREFERENCE       As String = "GetPlatPreference"

    Private _preference                     As [Assembly]
    Private _preferenceConfig               As Object
    Private _errCode                        As Int32

    Private _initialized                    As Boolean
    Private _sectionID                      As String

    Public Sub New()
        _errCode = 0
        _initialized = False
    End Sub

    Private Sub [Init](ByVal sectionID As String)
        ' The Finally block sets _initialized even after a failure, so a section that failed keeps
        ' its cached error code until a different section is requested.
        If _initialized And sectionID = _sectionID Then
            Return
        End If
        _errCode = 0
        _sectionID = sectionID

        ' Each lookup that returns Nothing stops with its own code from 102 to 105, and a missing
        ' assembly file gives 101. Any other exception sets 100 and is re-raised by Err.Raise, and
        ' Finally still marks the instance initialized.
        Try
            ' Get the gtpPreference
            _preference = System.AppDomain.CurrentDomain.Load(PREFERENCE_INTERFACE)
            If _preference Is Nothing Then
                _errCode = 102
                Return
            End If

            ' CreateGTPPrefFactory
            Dim factory As System.Type
            factory = _preference.GetType(PREFERENCE_FACTORY)
            If factory Is Nothing Then
                _errCode = 103
                Return
            End If

            ' GetPlatPreference
            Dim methodInfo As MethodInfo
            methodInfo = factory.GetMethod(GET_PLAT_PREFERENCE)
            If methodInfo Is Nothing Then
                _errCode = 104
                Return
            End If

            Dim param(0) As Object
            param(0) = sectionID

            _preferenceConfig = methodInfo.Invoke(Nothing, param)
            If _preferenceConfig Is Nothing Then
                _errCode = 105
                Return
            End If
        Catch e As FileNotFoundException
            _errCode = 101
        Catch ex As Exception
            _errCode = 100
            Err.Raise(_errCode)
        Finally
            _initialized = True
        End Try
    End Sub

    Public Function GeteWebEditorPreference(ByRef sectionID As String, ByRef errCode As Int32) As Object

        [Init](sectionID)

        ' errCode is written only on failure; on success it keeps the value the caller passed in.
        If _errCode <> 0 Then
            errCode = _errCode
            Return Nothing
        End If

        Return _preferenceConfig
    End Function


End Class

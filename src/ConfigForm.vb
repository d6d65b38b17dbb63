' Configures applications through a form, or silently from the command line: a first argument of
' /c configures all apps and /u unconfigures them, then the process ends. Otherwise the app list
' is filled; OK applies the chosen configuration, showing any error in a message box, and both
' buttons close the form.
Option Compare Text
Public Class ConfigForm

    Private Sub ConfigForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next

        If My.Application.CommandLineArgs.Count > 0 Then

            ' Option Compare Text makes this test case-insensitive, so /C matches as well.
            If My.Application.CommandLineArgs(0) = "/c" Then

                ConfigForAcad.ConfigAllApps()
                Dispose()
                End

            ElseIf My.Application.CommandLineArgs(0) = "/u" Then

                ConfigForAcad.UnconfigAllApps()
                Dispose()
                End

            End If
        End If

        ConfigForAcad.FillAppList()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Dispose()
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        Try
            ConfigForAcad.ConfigApps()

        Catch ex As Exception
            MsgBox(ex.Message, , "TALNETIX.Tools Configuration")
        End Try


        Dispose()
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(ConfigForm)
    End Sub

End Class

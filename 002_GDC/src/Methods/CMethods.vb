Namespace Methods
''' <summary>
''' Helpers shared by the methods.
''' </summary>
Friend Class CMethods

    ''' <summary>
    ''' Shows the exception in the message style of the library's functions, naming the method
    ''' where it was thrown.
    ''' </summary>
    Friend Shared Sub ShowException(ByVal ex As Exception, ByVal a_env As IKS.DTM.PrivateFunctions.IAppEnvironment)
        Dim Source As String = If(ex.TargetSite Is Nothing, "", ex.TargetSite.Name)
        Dim Message As String = "An Exception occured in Function " & Source & ControlChars.NewLine & "Source:  " & ex.Source & ControlChars.NewLine & "Message: " & ex.Message

        a_env.ShowMessage(Message, "Exception occured in Function " + Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
    End Sub

End Class
End Namespace

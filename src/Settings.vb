Namespace My

    ' Mono saves a setting only when it was assigned, not when a collection was changed in place,
    ' as Form1 changes the robot list; so the list is assigned again before the settings are saved.
    Partial Friend NotInheritable Class MySettings

        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            Me("RobotList") = Me("RobotList")
        End Sub
    End Class
End Namespace

' About box showing the application name, version, serial number and registered company, with
' training mode flagged in the title; OK closes it and each key press is logged to rchAbout.
Partial Public Class frmAbout


    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If InsightSettings.gTrnMode = True Then Me.Text = Me.Text & "        " & "****** TRAINING MODE ******* " 'Training Mode Checks
        Label1.Text = InsightSettings.gAppName & " Version " & InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor & vbCrLf & "Serial Number " & InsightSettings.gSerialNumber & vbCrLf & "Registered to " & InsightSettings.gCompanyName
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()

    End Sub

    Private Sub frmAbout_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' e.KeyValue is the key code, not the typed character, so pressing a gives 65 and
        ' Convert.ToChar shows A either way.
        rchAbout.Text &= "Code: " & e.KeyValue.ToString & "Character: " & Convert.ToChar(e.KeyValue) & System.Environment.NewLine
    End Sub
End Class

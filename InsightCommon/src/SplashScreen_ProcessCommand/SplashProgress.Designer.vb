Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen

Namespace SplashScreen_ProcessCommand
Partial Public Class SplashProgress
    Inherits SplashScreen

    Private components As IContainer = Nothing

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private labelControl1 As LabelControl
    Private pictureEdit1 As PictureEdit
    Private progressBarControl1 As ProgressBarControl

#Region "Component Designer generated code"
    Private Sub InitializeComponent()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(SplashProgress))
        Me.labelControl1 = New LabelControl()
        Me.pictureEdit1 = New PictureEdit()
        Me.progressBarControl1 = New ProgressBarControl()
        CType(Me.pictureEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.progressBarControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        ' 
        ' labelControl1
        ' 
        Me.labelControl1.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Me.labelControl1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.labelControl1.Location = New Point(23, 107)
        Me.labelControl1.Name = "labelControl1"
        Me.labelControl1.Size = New Size(136, 13)
        Me.labelControl1.TabIndex = 6
        Me.labelControl1.Text = "Copyright Example Software "
        ' 
        ' pictureEdit1
        ' 
        Me.pictureEdit1.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Me.pictureEdit1.EditValue = resources.GetObject("pictureEdit1.EditValue")
        Me.pictureEdit1.Location = New Point(305, 98)
        Me.pictureEdit1.Name = "pictureEdit1"
        Me.pictureEdit1.Properties.Appearance.BackColor = Color.Transparent
        Me.pictureEdit1.Properties.Appearance.Options.UseBackColor = True
        Me.pictureEdit1.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        Me.pictureEdit1.Size = New Size(123, 30)
        Me.pictureEdit1.TabIndex = 8
        ' 
        ' progressBarControl1
        ' 
        Me.progressBarControl1.Location = New Point(23, 21)
        Me.progressBarControl1.Name = "progressBarControl1"
        Me.progressBarControl1.Size = New Size(405, 27)
        Me.progressBarControl1.TabIndex = 9
        ' 
        ' SplashProgress
        ' 
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New Size(450, 150)
        Me.Controls.Add(Me.progressBarControl1)
        Me.Controls.Add(Me.pictureEdit1)
        Me.Controls.Add(Me.labelControl1)
        Me.Name = "SplashProgress"
        Me.Text = "Form1"
        CType(Me.pictureEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.progressBarControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

End Class
End Namespace

''' <summary>
''' Asks whether the model is updated from the analysis application now (Yes) or not (No), and
''' when to ask next time: RadioButton1 on save, RadioButton2 on close, RadioButton3 never. Cancel
''' keeps the current choice.
''' </summary>
Public Class Ask4Update
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Text = My.Resources.R2R_TITLE
        DlgUtils.SetREXDlgIcon(Me)
    End Sub
End Class

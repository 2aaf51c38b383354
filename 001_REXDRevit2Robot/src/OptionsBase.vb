Imports System.Windows.Forms

''' <summary>
''' Shared base for option dialogs, with no minimize, maximize or size grip.
''' </summary>
Public Class OptionsBase
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

End Class

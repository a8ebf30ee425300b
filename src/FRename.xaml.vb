' Modal text-input dialog: callers set and read Value, which mirrors txtValue, and check the
' DialogResult set by OK or Cancel.
Imports System.Windows

Public Class FRename

    Property Value() As String
        Get
            Return txtValue.Text
        End Get
        Set(newValue As String)
            txtValue.Text = newValue
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Setting DialogResult closes a window opened with ShowDialog.
        Me.DialogResult = True


    End Sub


    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
    End Sub

End Class

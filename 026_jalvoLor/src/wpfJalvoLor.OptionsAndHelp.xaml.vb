Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

    Private Sub ribmnuOptionen_Click(sender As Object, e As RoutedEventArgs) Handles ribmnuOptionen.Click

        mywpfTinOption = New wpfTinOption()

        ' ShowDialog blocks, so the reload below runs only after the dialog closes, whatever its
        ' result.
        mywpfTinOption.ShowDialog()

        '20.01.2020
        'auch Optionen nicht geöffnet wurden, werden hier trotzdem alle Icons neu geladen
        'dann sind alle Icons aktuell, falls Favoriten Dateien hinzugefügt wurde

        subFamilienEinlesen()

    End Sub

    Private Sub subDokuOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim mymnu As MenuItem

            mymnu = CType(sender, MenuItem)

            ' Tag holds the document path; Process.Start opens it with the program registered for
            ' its file type.
            Process.Start(mymnu.Tag)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class

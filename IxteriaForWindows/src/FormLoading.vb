Imports System.IO
Imports Ixteria.Core.GamePackage

''' <summary>
''' The startup form: lists the installed games, then starts the package named on the command line
''' or shows the chooser. Opened from the chooser's About button it only shows the program's name
''' and version.
''' </summary>
Public Class FormLoading

    Private Sub FormLoading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label_Product.Text = String.Format("{0} {1}", My.Application.Info.ProductName, My.Application.Info.Version)
        If Me.Modal Then
            PB_Loading.Visible = False
            Return
        End If
        g_gameList = GetGames()
        Try
            If g_externalFiles.Count > 0 Then
                StartPackage(g_externalFiles(0))
            Else
                FormGameChooser.Show()
            End If
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf & "{2}" & vbCrLf, Now.ToString, ex.Message, ex.StackTrace.ToString))
            FormGameChooser.Show()
        End Try
        ' Hidden rather than closed: the program ends when the chooser closes or the game exits.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))
    End Sub

    ''' <summary>
    ''' Installs the package file as the chooser's import does (an empty name.zip marker, then the
    ''' package unpacked into folder name) and starts it.
    ''' </summary>
    Private Sub StartPackage(fileName As String)
        Dim name = Path.GetFileNameWithoutExtension(fileName)
        Using stream = g_fileStorage.OpenFile(name + ".zip", Ixteria.Foundation.IO.FileMode.Create, FileAccess.ReadWrite)
        End Using
        Using stm = File.OpenRead(fileName)
            Dim game As New IxteriaGamePackage(name, stm, g_fileStorage)
            g_gameList.Add(game)
            Dim thread As New Threading.Thread(AddressOf GameThread.Start)
            thread.Start(game.Name)
        End Using
    End Sub

End Class

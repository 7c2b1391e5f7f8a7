' Lists the loaded game packages, lets the user start, delete, inspect or view the log of one, and
' imports a package file from disk when the list is empty. Starting a game stores its name in
' GameName, hides the form and runs GameThread.Start on a new thread with that name as its
' argument. An import reads the chosen file on a worker thread, adds the new package to
' g_gameList, then goes back to the UI thread through BeginInvoke to hide the progress bar and
' start the game. Closing fades the form out and exits the application, with m_closing guarding
' against running twice.
Imports System.Threading
Imports System.IO
Imports Ixteria.Core.GamePackage
Imports System.Runtime.InteropServices
Imports Common.ClockTimer
Imports Common.Debuger
Imports Common.Extension
Imports Common.Helper

Public Class FormGameChooser
    Private _GameName As String
    Property GameName As String
        Get
            Return _GameName
        End Get
        Set(value As String)
            _GameName = value
        End Set
    End Property

    ''' <summary>
    ''' The form is only hidden, not closed, so FormClosing and its exit path do not run while a
    ''' game plays.
    ''' </summary>
    Private Sub StartGame(ByVal name As String)
        Me.GameName = name
        Me.Hide()
        Dim thread As New Thread(AddressOf GameThread.Start)
        thread.Start(Me.GameName)
    End Sub

    Private Sub FormGameChooser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no packages GameName stays unset; otherwise it defaults to the first package even
        ' though nothing is selected in the list.
        If g_gameList.Count <= 0 Then Return
        For Each item In g_gameList
            LB_GameList.Items.Add(item.Name)
        Next
        GameName = g_gameList(0).Name
    End Sub

    Private m_closing As Boolean

    Private Sub FormGameChooser_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Application.Exit below raises FormClosing again; Mono's Exit does not stop that itself.
        If m_closing Then Return
        ' Set before fading so the second FormClosing raised by Application.Exit returns at once.
        m_closing = True
        ' Any error while fading is skipped so the hide and exit still happen.
        On Error Resume Next
        ' Opacity drops by 0.1 about every 100 ms, so the UI thread is blocked for roughly a
        ' second.
        For i As Double = 1.0 To 0 Step -0.1
            Me.Opacity = i
            System.Threading.Thread.Sleep(100)
        Next
        Me.Hide()
        System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub Btn_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_About.Click
        Using loading_form As New FormLoading
            loading_form.ShowDialog()
        End Using
    End Sub

    Private Sub Btn_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Exit.Click
        Application.Exit()
    End Sub

    Private Sub Btn_Load_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Load.Click
        ' A selection starts that game; items without a selection only prompt; an empty list opens
        ' a file dialog to import a package.
        If LB_GameList.SelectedItems.Count > 0 Then
            StartGame(LB_GameList.SelectedItem.ToString())
        ElseIf LB_GameList.Items.Count > 0 Then
            MessageBox.Show("Please choose a game to play!")
        Else
            Try
                Using dialog As New OpenFileDialog
                    With dialog
                        .Title = "Open a game"
                        .Filter = "Ixteria game package(*.rpk)|*.rpk|All files(*.*)|*.*"
                        If .ShowDialog() = DialogResult.OK Then
                            ' The stream is opened here on the UI thread and handed to the worker,
                            ' whose Finally closes it whether the import succeeds or fails.
                            Dim stm = .OpenFile
                            Dim name = IO.Path.GetFileNameWithoutExtension(.FileName)
                            PB_Progress.Visible = True
                            Dim thrd As New Threading.Thread(
                                Sub()
                                    Try
                                        ' Creates name.zip in storage and closes it at once, so
                                        ' the file exists before the package is built; picking
                                        ' "demo.rpk" gives the name "demo" and the file
                                        ' "demo.zip".
                                        Using stream = g_filestorage.OpenFile(name + ".zip", Ixteria.Foundation.IO.FileMode.Create, FileAccess.ReadWrite)
                                        End Using
                                        Dim game As New IxteriaGamePackage(name, stm, g_filestorage)
                                        g_gameList.Add(game)
                                        ' This lambda runs on the worker thread, so controls are
                                        ' touched only through BeginInvoke.
                                        Me.BeginInvoke(
                                            Sub()
                                                PB_Progress.Visible = False
                                                StartGame(game.Name)
                                            End Sub
                                            )
                                    Catch ex As Exception
                                        ' A file that is no game package is logged as the dialog's
                                        ' errors are, and the chooser stays as it was.
                                        Common.Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf & "{2}" & vbCrLf, Now.ToString, ex.Message, ex.StackTrace.ToString))
                                        Me.BeginInvoke(Sub() PB_Progress.Visible = False)
                                    Finally
                                        stm.Close()
                                    End Try
                                End Sub)
                            thrd.Start()
                        End If
                    End With
                End Using
            Catch ex As Exception
                ' Covers only the dialog and thread setup; the worker thread catches its own.
                Common.Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf & "{2}" & vbCrLf, Now.ToString, ex.Message, ex.StackTrace.ToString))
            End Try
        End If
    End Sub

    Private Sub Btn_ViewLog_Click(sender As Object, e As EventArgs) Handles Btn_ViewLog.Click
        If LB_GameList.SelectedIndex > -1 Then
            ' The log form is told which game to show before it opens modally over this form.
            FormViewLog.GameName = LB_GameList.SelectedItem.ToString
            FormViewLog.ShowDialog(Me)
        End If
    End Sub

    Private Sub StartToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartToolStripMenuItem.Click
        ' Starts the item selected in the list the menu was opened on; with none, nothing happens.
        Dim list As ListBox = CMS.SourceControl
        If list.SelectedItem Is Nothing Then Return
        StartGame(list.SelectedItem.ToString)
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        Dim list As ListBox = CMS.SourceControl
        If list.SelectedItem Is Nothing Then Return
        GameName = list.SelectedItem.ToString
        ' First throws if no package has the selected name; GameName is also overwritten here as a
        ' side effect.
        Dim root = g_gameList.First(Function(game) game.Name = GameName).GameContentRoot
        Dim folders = g_filestorage.GetDirectories()
        ' Nothing is deleted unless the content root is an existing storage directory and the user
        ' confirms.
        If folders.Contains(root) AndAlso MessageBox.Show("Are you sure to delete this game?", "Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.OK Then
            ' Removes the content folder, then its zip, then every list entry with that name, so
            ' storage, g_gameList and the list box stay in step.
            g_filestorage.DeleteDirectory(root, True)
            g_filestorage.DeleteFile(root + ".zip")
            g_gameList.RemoveAll(Function(game) game.Name = GameName)
            list.Items.Remove(GameName)
        End If
    End Sub

    Private Sub PropertyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PropertyToolStripMenuItem.Click
        ' Looks up the game selected in the list the menu was opened on, if any. First throws if none matches.
        Dim list As ListBox = CMS.SourceControl
        If list.SelectedItem Is Nothing Then Return
        Dim game = (From obj As GamePackageBase In g_gameList Where obj.Name = list.SelectedItem.ToString).First
        Dim sb As New System.Text.StringBuilder()
        With game
            sb.AppendLine("Name: " & .Name)
            ' Only name and author are shown, with no newline after the author.
            sb.Append("Author: " & .Author)
        End With
        MessageBox.Show(sb.ToString)
    End Sub
End Class

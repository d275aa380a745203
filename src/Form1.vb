''' <summary>
''' When the form loads, it asks the user to confirm and to pick a backup folder. It then deletes a
''' fixed set of log and configuration files from two places: a subfolder of the machine-wide
''' application data folder and the application's own folder. Last, it copies four database files
''' from the application's mdb subfolder into an mdb subfolder of the chosen folder. The chosen path
''' is kept in a field that the copy helper reads, so it must be set before any copy runs. Deletion
''' errors are ignored per file, while copy errors go to the label per file.
''' </summary>
Public Class Form1
    Private gconstUserDirectory As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\B-Alert"
    ''' <summary>
    ''' Set only when the folder dialog returns OK, and read by BackUpMDBFiles to build every target
    ''' path.
    ''' </summary>
    Private mstrfolderwaarheen As String

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The box shows Yes, No and Cancel, and only Yes goes on. An exception in any later
            ' step skips the rest, including the closing message, and is shown in the label.
            If MsgBox("Weet U zeker, dat u B-Alert wilt verwijderen?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Critical, "Verwijderen") = MsgBoxResult.Yes Then
                Dim nieuwdirectory As New FolderBrowserDialog
                With nieuwdirectory
                    .RootFolder = Environment.SpecialFolder.Desktop
                    .Description = "Selecteer waarheen u de backupfiles wilt plaatsen"

                    If .ShowDialog = Windows.Forms.DialogResult.OK Then
                        Me.mstrfolderwaarheen = .SelectedPath()
                    Else
                        Label1.Text = "Geen actie ondernomen"
                        ' Leaving here means nothing is deleted or copied when the folder choice
                        ' is cancelled.
                        Exit Sub
                    End If
                End With

                ' VerwijderFile swallows its own errors, so a missing or locked file does not stop
                ' the later deletions.
                Call VerwijderFile("attentiedbg.log", gconstUserDirectory)
                Call VerwijderFile("badumpdbg.log", gconstUserDirectory)
                Call VerwijderFile("emaildbg.log", gconstUserDirectory)
                Call VerwijderFile("webmaildbg.log", gconstUserDirectory)
                Call VerwijderFile("capidbg.log", gconstUserDirectory)
                Call VerwijderFile("serverfout.log", gconstUserDirectory)
                Call VerwijderFile("Server.geg", gconstUserDirectory)
                Call VerwijderFile("fout.log", gconstUserDirectory)
                Call VerwijderFile("grid.cfg", gconstUserDirectory)
                Call VerwijderFile("TringDebugFile.log", gconstUserDirectory)

                Call VerwijderFile("Instel.geg", My.Application.Info.DirectoryPath)
                Call VerwijderFile("MSN.cfg", My.Application.Info.DirectoryPath)
                Call VerwijderFile("tijden.cfg", My.Application.Info.DirectoryPath)
                Call VerwijderFile("Aanwezig.cfg", My.Application.Info.DirectoryPath)
                Call VerwijderFile("instelTT.cfg", My.Application.Info.DirectoryPath)
                Call VerwijderFile("eenkeer.sgz", My.Application.Info.DirectoryPath)
                Call VerwijderFile("Volgorde.cfg", My.Application.Info.DirectoryPath)

                ' The target mdb folder is created first because File.Copy does not create missing
                ' folders.
                If Not MapExists(Me.mstrfolderwaarheen & "\mdb") Then
                    MkDir(Me.mstrfolderwaarheen & "\mdb")
                End If
                Call BackUpMDBFiles("Adressen.mdb")
                Call BackUpMDBFiles("caller.mdb")
                Call BackUpMDBFiles("CallerDB.mdb")
                Call BackUpMDBFiles("mdbAccess.mdb")

                ' Reached even when some copies failed, since BackUpMDBFiles catches its own
                ' errors.
                MsgBox("Om B-Alert definitief te verwijderen,doe dit via configuratiescherm")
            Else
                Label1.Text = "Geen actie ondernomen"
            End If
        Catch ex As Exception
            Label1.Text = ex.Message
        End Try
    End Sub

    Private Function BackUpMDBFiles(ByVal Filename As String) As Boolean
        ' File.Copy does not overwrite, so an existing file of the same name throws; the error
        ' is shown in the label and the remaining copies still run.
        Try
            ' Source and target differ only in the base folder: for "caller.mdb", the file in the
            ' application folder's mdb subfolder goes to mdb\caller.mdb under the chosen folder.
            System.IO.File.Copy(My.Application.Info.DirectoryPath & "\mdb\" & Filename, Me.mstrfolderwaarheen & "\mdb\" & Filename)
        Catch ex As Exception
            Label1.Text = ex.Message
        End Try
    End Function


    Private Function VerwijderFile(ByVal filename As String, ByVal directory As String) As Boolean
        Try

            ' The existence check skips missing files; an error from Kill, such as denied access,
            ' is caught and ignored.
            If FileExists(directory & "\" & filename) Then
                Kill(directory & "\" & filename)
            End If

        Catch ex As Exception
            'geen bestand
        End Try
    End Function
    Public Function FileExists(ByRef FullFileName As String) As Boolean
        Try
            ' File.Exists returns False instead of throwing for empty or invalid paths and for a
            ' path that names a directory.
            Return System.IO.File.Exists(FullFileName)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function MapExists(ByRef FullMapName As String) As Boolean
        Try
            ' Directory.Exists likewise returns False for a path that names a file.
            Return System.IO.Directory.Exists(FullMapName)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

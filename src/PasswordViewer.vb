Imports System.IO

''' <summary>The main form of the application; identifies and shows a specific password information</summary>
''' <remarks>There are three things: 
'''         1) Identifying one or more matching password, 
'''         2) Copying the password to the clipboard
'''         3) Modifying a password
'''      Identifying a password is done by filtering tha data (PasswordViewer grid) with the text typed into the textbox on top. 
'''      The context menu of the grid copies the password of the current row to the clipboard (the clipboard can be pasted somewhere else then)
'''      or shows a textbox that allows the given password to be changed. Enter stores the new password, Esc cancels the change.
'''      Esc outside of that textbox ends the application. </remarks>
Partial Public Class PasswordViewer

#Region "Persistence"
    Private m_Passwords As Passwords

    ''' <summary>The passwords file should be encrypted and compressed (ini files can be easily read; all other data files only hold small private information)</summary>
    Private Const cFileExt As String = ".ctpwd"

    ''' <summary>
    ''' This base folder includes the assembly's company, product and version, so a new version
    ''' number means a different data folder.
    ''' </summary>
    Private Function DataPath(ByVal piPath As String) As String
        Return Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, piPath)
    End Function

#End Region

#Region "Toggling Grid and TextBox (Window)"

    Private m_PasswordTextBox As TextBox
    Private m_FileName As String = String.Empty

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)

        ' End program when Escape is hit and the password textbox is not visible
        If Not e.Handled AndAlso (e.KeyCode = Keys.Escape) AndAlso (Not m_PasswordTextBox.Visible) Then
            ' KeyPreview runs this before the password textbox gets the key, so
            ' PasswordTextBoxKeyDown has not set e.Handled yet. The Visible check is what keeps
            ' Escape in that textbox from closing the form.
            Close()

        End If

    End Sub

#End Region

#Region "I/O"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' instanciate textbox for changing passwords
        m_PasswordTextBox = New TextBox
        AddHandler m_PasswordTextBox.KeyDown, AddressOf PasswordTextBoxKeyDown

        ' make it invisible until a password is changed
        m_PasswordTextBox.Visible = False

        ' oops, we don't want a clear password!
        m_PasswordTextBox.PasswordChar = "*"c

        ' size it right to avoid scrollbars
        m_PasswordTextBox.Size = New Size(120, 24)
        m_PasswordTextBox.Location = DataGridView1.Location

        ' add it to the form
        Controls.Add(m_PasswordTextBox)

        ' filers must be available BEFORE opening the file
        ' as a filter refresh might happen at some stage
        m_Passwords = New Passwords
        ' lets name the table, helps identifying it in xml
        m_Passwords.TableName = "Passwords"

        Dim lFileName As String = DataPath(String.Format("password{0}", cFileExt))

        If (Not String.IsNullOrEmpty(Command())) AndAlso _
            IO.File.Exists(Command()) Then
            ' show this file only as it is an explicit command line 
            lFileName = Command()

        End If

        ' m_FileName is kept even when the file does not exist, so OnClosing creates it at this
        ' path.
        OpenFile(lFileName)

        ' show grid
        DataGridView1.ColumnHeadersVisible = True
        ' ... with data
        DataGridView1.DataSource = m_Passwords

        ' hide password column
        DataGridView1.Columns(1).Visible = False
        ' Mono counts a hidden column's width when Tab scrolls to a cell, so it takes the least room
        DataGridView1.Columns(1).Width = DataGridView1.Columns(1).MinimumWidth

        ' Mono's grid loses what is typed into its own new row, and may end the program,
        ' so an empty entry at the end takes its place
        DataGridView1.AllowUserToAddRows = False
        m_Passwords.Rows.Add()

        ' autowrap long descriptions
        DataGridView1.Columns(2).DefaultCellStyle.WrapMode = DataGridViewTriState.True

        ' finally hookup filter
        FilterUtility.RegisterFilter(TextBox1, m_Passwords)

        EnableAutoShutDown(cAutoShutdownSeconds)

        ResizeGrid()

        DataGridView1.ContextMenuStrip = ContextMenuStrip1

    End Sub

    Private Sub OpenFile(ByVal piFileName As String)

        m_FileName = piFileName

        If IO.File.Exists(piFileName) Then

            ' This is the reverse of the save order in OnClosing: decrypt first, then decompress.
            Using lFileStream As FileStream = New FileStream(piFileName, IO.FileMode.Open)
                Using lDecryptedStream As MemoryStream = _
                            EncryptionUtility.DecryptStream(lFileStream)

                    ' Rewind so reading starts at the first byte, whatever position the utility
                    ' left.
                    lDecryptedStream.Position = 0
                    Using lDecompressedStream As MemoryStream = _
                                CompressionUtility.Decompress(lDecryptedStream)

                        lDecompressedStream.Position = 0
                        ' ReadXml marks every loaded row as Added. The AcceptChanges below resets
                        ' that, so GetChanges in OnClosing reports only edits made in this
                        ' session.
                        m_Passwords.ReadXml(lDecompressedStream)
                        ' read complete; we may altered the datastructure
                        ' thus we nee to reaccept all original data
                        m_Passwords.AcceptChanges()

                        lDecompressedStream.Close()

                    End Using
                    lDecryptedStream.Close()
                End Using
                lFileStream.Close()
            End Using
        End If

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' an edit still pending in the grid's current row belongs to the table before saving
        BindingContext(m_Passwords).EndCurrentEdit()

        ' empty entries are not saved
        For Each lRow As DataRow In m_Passwords.Select("ISNULL(UserName, '') = '' AND ISNULL(Password, '') = '' AND ISNULL(Description, '') = ''")
            lRow.Delete()
        Next

        ' GetChanges returns Nothing when no row was added, changed or deleted since loading. An
        ' untouched file is never rewritten, and a missing file is created only once something
        ' changes.
        If (IsNothing(m_Passwords.GetChanges())) Then
            ' if the table is empty there are no changes,
            ' this works also for added rows that need to be saved

            Return
        End If

        Using lMs As New MemoryStream()
            ' The file holds rows only. The columns come from the Passwords constructor when
            ' loading.
            m_Passwords.WriteXml(lMs, XmlWriteMode.IgnoreSchema, False)
            lMs.Position = 0
            ' Saving compresses first and then encrypts. OpenFile must undo these in reverse
            ' order.
            Using lCompressedStream As MemoryStream = _
                CompressionUtility.Compress(lMs)
                lCompressedStream.Position = 0
                Using lEncryptedStream As MemoryStream = _
                        EncryptionUtility.EncryptStream(lCompressedStream)
                    lEncryptedStream.Position = 0
                    ' Create truncates the existing file. The data goes back to the file that was
                    ' opened, including one named on the command line.
                    Using lFs As New FileStream(m_FileName, IO.FileMode.Create)
                        lEncryptedStream.WriteTo(lFs)
                        lFs.Close()
                    End Using
                    lEncryptedStream.Close()
                End Using
                lCompressedStream.Close()
            End Using
            lMs.Close()
        End Using

    End Sub

#End Region

#Region "AutoShutDown"

    ''' <summary>The following code shuts down after 30 seconds of inactivity</summary>
    '''  <remarks>As the clipboard only stores a string which could of course be read by other application,
    ''' I prefer to shutdown the application after a short time of inactivity.
    ''' In addition, no one should leave a passwordReader unattended anyway. 
    ''' 30 seconds are pretty short time to _guess_ the password, so that's the current default for this app.</remarks>
    Private Const cAutoShutdownSeconds As Double = 30.0R
    Private m_ShutdownTimer As Timer
    Private m_TimeToShutdown As DateTime

    Private Sub AutoShutdownHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The remaining time is rounded. 9.4 s shows 9 in the title, while 9.6 s rounds to 10 and
        ' keeps the normal title. At 0.5 s or less it rounds to 0 and the form closes.
        Dim lSeconds As Integer = CInt(Math.Round(m_TimeToShutdown.Subtract(Now()).TotalSeconds))

        If 1 > lSeconds Then
            ' stop pointless updated and prevent multiple events
            m_ShutdownTimer.Stop()
            m_ShutdownTimer.Dispose()
            m_ShutdownTimer = Nothing
            ' Close runs OnClosing, so pending edits are saved on an automatic shutdown too.
            Close()
        ElseIf 10 > lSeconds Then
            ' count down
            Text = String.Format("Shutting down in {0} seconds", lSeconds)
        Else
            Text = "Password Protector"
        End If

    End Sub

    ''' <summary>
    ''' With KeyPreview on, this fires for keys typed in any child control, the filter and password
    ''' textboxes included.
    ''' </summary>
    Private Sub KeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' on keydown (everywhere)
        ' reset timer
        m_TimeToShutdown = Now.AddSeconds(cAutoShutdownSeconds)
    End Sub

    ''' <summary>
    ''' Only mouse movement over the grid counts as activity.
    ''' </summary>
    Private Sub MouseMoveHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' on mouse move over the datagrid
        ' reset timer
        m_TimeToShutdown = Now.AddSeconds(cAutoShutdownSeconds)
    End Sub

    Private Sub EnableAutoShutDown(ByVal piSeconds As Double)
        ' preview to detect keydown for whole form
        KeyPreview = True
        m_ShutdownTimer = New Timer
        ' check every second -> don't waste cpu
        m_ShutdownTimer.Interval = 1000
        ' reset time
        m_TimeToShutdown = Now.AddSeconds(cAutoShutdownSeconds)

        ' make it work
        AddHandler m_ShutdownTimer.Tick, AddressOf AutoShutdownHandler
        AddHandler KeyDown, AddressOf KeyDownHandler
        AddHandler DataGridView1.MouseMove, AddressOf MouseMoveHandler

        ' enable it
        m_ShutdownTimer.Start()

    End Sub

#End Region

#Region "Password Clipboard and Change"

    Private Function GetCurrentPassword() As String

        ' CStr on DBNull throws, so an empty cell is returned as an empty string.
        If DBNull.Value Is DataGridView1.CurrentRow.Cells(1).Value Then
            Return String.Empty
        End If

        Return CStr(DataGridView1.CurrentRow.Cells(1).Value)

    End Function

    Private Sub CopyPasswordToClipboard()
        ' Clipboard.SetText throws on an empty string, so a missing or empty password leaves the
        ' clipboard unchanged.
        If DBNull.Value Is DataGridView1.CurrentRow.Cells(1).Value OrElse _
            String.IsNullOrEmpty(CStr(DataGridView1.CurrentRow.Cells(1).Value)) Then
            Return
        End If

        My.Computer.Clipboard.SetText(CStr(DataGridView1.CurrentRow.Cells(1).Value), TextDataFormat.UnicodeText)
    End Sub

    Private Sub ChangeCurrentPassword()
        With m_PasswordTextBox
            .Text = String.Empty
            ' The textbox was added after the grid, so it lies behind it in z-order until brought
            ' to the front.
            .BringToFront()
            .Visible = True
            .Select()
        End With
    End Sub

    Private Sub SetCurrentPassword()
        ' Writing the cell marks the row Modified, which makes OnClosing save. An empty entry
        ' stores an empty string, not DBNull.
        DataGridView1.CurrentRow.Cells(1).Value = m_PasswordTextBox.Text
    End Sub

    Private Sub CopyPasswordToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyPasswordToolStripMenuItem.Click
        CopyPasswordToClipboard()
    End Sub

    Private Sub ChangePasswordToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChangePasswordToolStripMenuItem.Click
        ChangeCurrentPassword()
    End Sub

    Private Sub PasswordTextBoxKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Select Case e.KeyCode
            Case Keys.Enter
                ' store the new password and hide the textbox
                e.Handled = True
                e.SuppressKeyPress = True
                SetCurrentPassword()
                m_PasswordTextBox.Text = String.Empty
                m_PasswordTextBox.Visible = False

            Case Keys.Escape
                ' nothing todo
                e.Handled = True
                e.SuppressKeyPress = True
                ' Clear the text so a cancelled entry does not stay in the hidden control.
                m_PasswordTextBox.Text = String.Empty
                m_PasswordTextBox.Visible = False

        End Select

    End Sub

#End Region

#Region "GridStyle"

    ''' <summary>The grid hols a three-column password information. the third is for descriptions, which might be long,
    ''' so it gets the remaining width of the grid.</summary>
    ''' <remarks>The grid is to be resized when the form is loading to each the main window size and after each resize operation</remarks>
    Private Sub ResizeGrid()
        ' Column 1 is hidden, so only columns 0 and 2 share the width. The grid sits at x = 0, so
        ' Right equals its width. Example: Right 406 and column 0 at 100 give 406 - 100 - 48 = 258
        ' for the description.
        DataGridView1.Columns(2).Width = DataGridView1.Right - DataGridView1.Columns(0).Width - 48
        DataGridView1.AutoResizeRows()
    End Sub

    Private Sub DataGridView1_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        ' the last row got a value, so an empty entry follows it
        If e.RowIndex = DataGridView1.RowCount - 1 Then
            m_Passwords.Rows.Add()
        End If
    End Sub

    Private Sub PasswordViewer_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ResizeGrid()
    End Sub

#End Region

    Private Class Passwords
        Inherits DataTable

        Public ColumnUserName As DataColumn
        Public ColumnPassword As DataColumn
        Public ColumnDescription As DataColumn

        Public Sub New()
            BeginInit()
            Init()
            EndInit()

        End Sub

        Private Sub Init()
            ' The column order fixes the indices used by the form: 0 user name, 1 password, 2
            ' description. The names are also the XML element names in the file.
            ColumnUserName = Columns.Add("UserName")
            ColumnPassword = Columns.Add("Password")
            ColumnDescription = Columns.Add("Description")

        End Sub

    End Class


End Class

Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the program's form as a user does; its data folder lies in a temporary folder</summary>
Friend Module Session

    ''' <summary>
    ''' Path of the program's data file inside the temporary folder; tests delete it, read its bytes
    ''' and check its write time to see what closing the form stored.
    ''' </summary>
    Friend ReadOnly DataFile As String

    ''' <summary>
    ''' Every test first touches this module through Save, Start or DataFile, so the environment
    ''' variable is set before any form looks for its data folder.
    ''' </summary>
    Sub New()
        ' the data folder follows XDG_CONFIG_HOME under Mono, so no test touches the user's own file
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
        ' The data folder is read only after the variable is set, so it lies in the fresh
        ' temporary folder; a new GUID per run keeps runs apart.
        DataFile = Path.Combine(Microsoft.VisualBasic.FileIO.SpecialDirectories.CurrentUserApplicationData, "password.ctpwd")
    End Sub

    ''' <summary>
    ''' Show followed by DoEvents lets the form load and lay out its controls before a test reads
    ''' the grid or the title.
    ''' </summary>
    Friend Function Start() As PasswordViewer
        Dim lForm As New PasswordViewer
        lForm.Show()
        Application.DoEvents()
        Return lForm
    End Function

    ''' <summary>Saves entries (user name, password, description each) through the program: typed into the grid, then closed</summary>
    Friend Sub Save(ByVal ParamArray piEntries() As String)
        ' Deleting the file first makes the form start with only the grid's blank new row, so
        ' every triple below is typed into a known grid.
        File.Delete(DataFile)
        Dim lForm As PasswordViewer = Start()
        ' The entries are read as whole triples, so the array length must be a multiple of three
        ' or i + 2 runs past its end.
        For i As Integer = 0 To piEntries.Length - 1 Step 3
            ' The last row is always the blank new row; filling it commits an entry and adds a new
            ' blank row, so after the first triple RowCount is 2 and the second triple goes to row
            ' 1.
            Dim lRow As Integer = Grid(lForm).RowCount - 1
            TypeCell(lForm, lRow, 0, piEntries(i))
            TypeCell(lForm, lRow, 2, piEntries(i + 2))
            ' An empty password skips the password box and leaves that cell empty, which later
            ' tests use for an entry without a password.
            If piEntries(i + 1) <> "" Then ChangePassword(lForm, lRow, piEntries(i + 1), Keys.Enter)
        Next
        ' The tests rely on closing the form to write the data file.
        lForm.Close()
    End Sub

    Friend Function Grid(ByVal piForm As Form) As DataGridView
        Return CType(piForm.Controls("DataGridView1"), DataGridView)
    End Function

    ''' <summary>
    ''' Returns the first top-level textbox masked with '*', or Nothing when the form has none.
    ''' </summary>
    Friend Function PasswordBox(ByVal piForm As Form) As TextBox
        For Each lControl As Control In piForm.Controls
            If TypeOf lControl Is TextBox AndAlso CType(lControl, TextBox).PasswordChar = "*"c Then Return CType(lControl, TextBox)
        Next
        Return Nothing
    End Function

    ''' <summary>Each row as user/password/description</summary>
    Friend Function Rows(ByVal piForm As Form) As String()
        ' Each grid row, the blank new row included, becomes its cell values joined by "/";
        ' Convert.ToString turns Nothing and DBNull into empty text, so the new row reads "//".
        Return (From lRow As DataGridViewRow In Grid(piForm).Rows
                Select String.Join("/", (From lCell As DataGridViewCell In lRow.Cells Select Convert.ToString(lCell.Value)).ToArray())).ToArray()
    End Function

    Friend Sub TypeCell(ByVal piForm As Form, ByVal piRow As Integer, ByVal piColumn As Integer, ByVal piText As String)
        ' The cell is made current before BeginEdit so the editing control sits on it; EndEdit
        ' then commits the text as leaving the cell would.
        Grid(piForm).CurrentCell = Grid(piForm)(piColumn, piRow)
        Grid(piForm).BeginEdit(True)
        Grid(piForm).EditingControl.Text = piText
        Grid(piForm).EndEdit()
    End Sub

    Friend Sub ChangePassword(ByVal piForm As Form, ByVal piRow As Integer, ByVal piText As String, ByVal piKey As Keys)
        ' The tests expect the context menu to act on the current row, so the row is made current
        ' first through its first column.
        Grid(piForm).CurrentCell = Grid(piForm)(0, piRow)
        Grid(piForm).ContextMenuStrip.Items(1).PerformClick()
        PasswordBox(piForm).Text = piText
        PressKey(PasswordBox(piForm), piKey)
    End Sub

    ''' <summary>A key pressed in a control, handed on as the message loop does (KeyPreview included)</summary>
    Friend Sub PressKey(ByVal piControl As Control, ByVal piKey As Keys)
        ' PreProcessMessage gives the form its KeyPreview and dialog-key handling first; only a
        ' key nobody takes there reaches the control's window procedure.
        Dim lMessage As Message = Message.Create(piControl.Handle, &H100, New IntPtr(piKey), IntPtr.Zero)
        If Not piControl.PreProcessMessage(lMessage) Then piControl.WindowTarget.OnMessage(lMessage)
        Application.DoEvents()
    End Sub

    Friend Function WaitFor(ByVal piCondition As Func(Of Boolean)) As Boolean
        ' Pumps messages for at most five seconds so timers and closing can run, sleeping 20 ms
        ' per turn instead of spinning.
        Dim lEnd As DateTime = Now.AddSeconds(5)
        While Not piCondition() AndAlso Now < lEnd
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        ' The condition is checked once more so the result reflects the state at the deadline, not
        ' the last loop test.
        Return piCondition()
    End Function

End Module

''' <summary>
''' The tests share the data file, the clipboard and the environment variable, which is why the
''' assembly disables parallel runs.
''' </summary>
Public Class PasswordViewerTests

    <Fact>
    Public Sub StartShowsTheSavedEntries()
        Save("alice", "secret1", "Mail", "bob", "hunter2", "Bank")
        Dim lForm As PasswordViewer = Start()
        Assert.Equal("Password Protector", lForm.Text)
        Assert.Equal({"alice/secret1/Mail", "bob/hunter2/Bank", "//"}, Rows(lForm))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ClosingSavesOnlyAChangedSession()
        File.Delete(DataFile)
        Start().Close()
        Assert.False(File.Exists(DataFile))

        Save("alice", "secret1", "Mail")
        Dim lBytes() As Byte = File.ReadAllBytes(DataFile)
        ' Setting an old write time lets the next check prove that an unchanged session leaves the
        ' file untouched.
        File.SetLastWriteTime(DataFile, New DateTime(2020, 1, 1))
        Start().Close()
        Assert.Equal(New DateTime(2020, 1, 1), File.GetLastWriteTime(DataFile))

        Dim lForm As PasswordViewer = Start()
        TypeCell(lForm, 0, 2, "Mail at home")
        lForm.Close()
        ' Comparing bytes shows the file was rewritten, not just that the rows look right.
        Assert.NotEqual(lBytes, File.ReadAllBytes(DataFile))
        lForm = Start()
        Assert.Equal({"alice/secret1/Mail at home", "//"}, Rows(lForm))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub CopyPasswordPutsThePasswordOnTheClipboard()
        Save("alice", "secret1", "Mail", "bob", "", "Bank")
        Dim lForm As PasswordViewer = Start()
        ' With no cell chosen the first row is current, so the first menu item copies alice's
        ' password.
        Grid(lForm).ContextMenuStrip.Items(0).PerformClick()
        Assert.Equal("secret1", Clipboard.GetText())

        ' A known clipboard text shows that copying an empty password leaves the clipboard as it
        ' was.
        Clipboard.SetText("before")
        Grid(lForm).CurrentCell = Grid(lForm)(0, 1)
        Grid(lForm).ContextMenuStrip.Items(0).PerformClick()
        Assert.Equal("before", Clipboard.GetText())
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ChangePasswordStoresOnEnterAndCancelsOnEscape()
        Save("alice", "secret1", "Mail")
        Dim lForm As PasswordViewer = Start()
        Grid(lForm).ContextMenuStrip.Items(1).PerformClick()
        Assert.True(PasswordBox(lForm).Visible)
        PasswordBox(lForm).Text = "typed"
        PressKey(PasswordBox(lForm), Keys.Escape)
        Assert.False(PasswordBox(lForm).Visible)
        Assert.Equal("alice/secret1/Mail", Rows(lForm)(0))

        ChangePassword(lForm, 0, "new one", Keys.Enter)
        Assert.False(PasswordBox(lForm).Visible)
        lForm.Close()
        lForm = Start()
        Assert.Equal("alice/new one/Mail", Rows(lForm)(0))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub EscapeClosesTheFormButNotThePasswordBox()
        Dim lForm As PasswordViewer = Start()
        Grid(lForm).ContextMenuStrip.Items(1).PerformClick()
        ' Escape in the password box hides only the box; the same key in the grid closes and
        ' disposes the form.
        PressKey(PasswordBox(lForm), Keys.Escape)
        Assert.True(lForm.Visible)
        PressKey(Grid(lForm), Keys.Escape)
        Assert.True(lForm.IsDisposed)
    End Sub

    <Fact>
    Public Sub AutoShutdownCountsDownAndClosesWithSaving()
        Save("alice", "secret1", "Mail")
        Dim lForm As PasswordViewer = Start()
        ' The shutdown time is a private field set through reflection, so the countdown runs in
        ' seconds instead of the program's own delay.
        Dim lTimeToShutdown As FieldInfo = GetType(PasswordViewer).GetField("m_TimeToShutdown", BindingFlags.NonPublic Or BindingFlags.Instance)
        lTimeToShutdown.SetValue(lForm, Now.AddSeconds(5))
        Assert.True(WaitFor(Function() lForm.Text.StartsWith("Shutting down in ")))
        ' The title shows whole seconds left, 4 or 5 depending on when the timer ticks after the
        ' five seconds were set.
        Assert.Matches("^Shutting down in [45] seconds$", lForm.Text)

        PressKey(Grid(lForm), Keys.A)
        Assert.True(WaitFor(Function() lForm.Text = "Password Protector"))

        TypeCell(lForm, 0, 2, "Mail at home")
        ' A shutdown time of now closes the form; the reopened form showing the edit proves the
        ' shutdown saved it.
        lTimeToShutdown.SetValue(lForm, Now)
        Assert.True(WaitFor(Function() lForm.IsDisposed))
        lForm = Start()
        Assert.Equal("alice/secret1/Mail at home", Rows(lForm)(0))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub GridHidesThePasswordAndGivesTheDescriptionTheRest()
        Save("alice", "secret1", "Mail")
        Dim lForm As PasswordViewer = Start()
        Assert.False(Grid(lForm).Columns(1).Visible)
        ' The description takes the width left after the first column: with the grid's right edge
        ' at 600 and column 0 at 150 it is 600 - 150 - 48 = 402.
        Assert.Equal(Grid(lForm).Right - Grid(lForm).Columns(0).Width - 48, Grid(lForm).Columns(2).Width)
        ' Tab from the first column skips the hidden password column and lands on the description
        ' without scrolling sideways.
        PressKey(Grid(lForm), Keys.Tab)
        Assert.Equal(2, Grid(lForm).CurrentCell.ColumnIndex)
        Assert.Equal(0, Grid(lForm).HorizontalScrollingOffset)
        lForm.Close()
    End Sub

    <Fact>
    Public Sub TypingOnTopFiltersTheGrid()
        Save("alice", "secret1", "Mail at home", "bob", "hunter2", "Bank 50% [main]", "carl", "", "Shop")
        Dim lForm As PasswordViewer = Start()
        Dim lFilter As TextBox = CType(lForm.Controls("TextBox1"), TextBox)
        lFilter.Text = "LIC"
        Assert.Equal({"alice/secret1/Mail at home"}, Rows(lForm))
        ' FilterUtility turns this into 0[%] [[]m, so % and [ match as plain text and only the
        ' bank entry fits.
        lFilter.Text = "0% [m"
        Assert.Equal({"bob/hunter2/Bank 50% [main]"}, Rows(lForm))
        ' The asterisk is bracketed and matches only a literal asterisk, which no entry has.
        lFilter.Text = "*"
        Assert.Empty(Rows(lForm))
        ' The quote is doubled, so the filter stays valid and simply finds nothing.
        lFilter.Text = "o'"
        Assert.Empty(Rows(lForm))
        lFilter.Text = ""
        ' An empty filter shows all three entries plus the blank new row.
        Assert.Equal(4, Rows(lForm).Length)
        lForm.Close()
    End Sub

    <Fact>
    Public Sub EntriesAreAddedEditedAndDeletedInTheGrid()
        Save("alice", "secret1", "Mail", "bob", "hunter2", "Bank")
        Dim lForm As PasswordViewer = Start()
        ' Row 2 is the blank new row, so typing into it adds carol as a third entry.
        TypeCell(lForm, 2, 0, "carol")
        TypeCell(lForm, 2, 2, "Shop")
        ChangePassword(lForm, 2, "pw3", Keys.Enter)
        TypeCell(lForm, 1, 2, "Bank 2")
        Grid(lForm).CurrentCell = Grid(lForm)(0, 0)
        Grid(lForm).Rows(0).Selected = True
        PressKey(Grid(lForm), Keys.Delete)
        lForm.Close()

        lForm = Start()
        Assert.Equal({"bob/hunter2/Bank 2", "carol/pw3/Shop", "//"}, Rows(lForm))
        lForm.Close()
    End Sub

End Class

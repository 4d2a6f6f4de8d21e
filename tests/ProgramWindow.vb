Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports CatiaInnovatorConnector

''' <summary>
''' Starts Form1 as the program does (its first argument, its saved settings), on a copy of the
''' sample server, and drives it as a user: it clicks the real controls and closes each message
''' box, keeping its caption and text, with the answers and folders that the test gives.
''' </summary>
Public Class ProgramWindow
    Implements IDisposable

    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> argv As String()) As Integer
    End Function

    Public ReadOnly Server As String = Scratch()
    Public ReadOnly WorkDir As String = Scratch()
    Public Form As Form1
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Public ReadOnly Folders As New Queue(Of String)
    Private ReadOnly shown As New ManualResetEvent(False)

    ''' <param name="catia">CATIA_DOCUMENTS (";" lists none); Nothing for a CAD system not running.</param>
    ''' <param name="argument">The first argument; Nothing for the server copy.</param>
    Public Sub New(Optional catia As String = ";", Optional argument As String = Nothing, Optional serverWorkDir As Boolean = True, Optional savedWorkDir As String = "")
        Dim sample = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(sample, "stubs", "server"))
            sample = Path.GetDirectoryName(sample.TrimEnd("/"c))
        End While
        For Each f In Directory.GetFiles(Path.Combine(sample, "stubs", "server"), "*", SearchOption.AllDirectories)
            Dim target = Server & f.Substring(Path.Combine(sample, "stubs", "server").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        If serverWorkDir Then EditServer(Sub(db) db.SelectSingleNode("//Item[login_name='jdoe']/working_directory").InnerText = WorkDir)
        StartCad(catia)
        For Each pair In {({"url", ""}), ({"login", "jdoe"}), ({"db", "PLM"}), ({"search", "*"}), ({"wDir", savedWorkDir})}
            Settings.GetType().GetProperty(pair(0)).SetValue(Settings, pair(1))
        Next
        mono_runtime_set_main_args(2, {"CatiaInnovatorConnector.exe", If(argument, Server)})
        current = Me
        StartWindowThread()
        marshal.BeginInvoke(New Action(Sub()
                                           Form = New Form1
                                           AddHandler Form.Shown, Sub() shown.Set()
                                           Form.Show()
                                       End Sub))
        If Not shown.WaitOne(60000) Then Throw New TimeoutException("The window did not open")
    End Sub

    ''' <summary>The program's My.Settings.</summary>
    Public Shared ReadOnly Property Settings As Object
        Get
            Return GetType(Form1).Assembly.GetType("CatiaInnovatorConnector.My.MySettings").GetProperty("Default").GetValue(Nothing)
        End Get
    End Property

    ''' <summary>A private field of the window, such as its server connection.</summary>
    Public Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    ''' <summary>Starts the CAD system anew with these documents open; Nothing: not running.</summary>
    Public Shared Sub StartCad(documents As String)
        Environment.SetEnvironmentVariable("CATIA_DOCUMENTS", documents)
        GetType(INFITF.Application).GetField("session", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Private Shared marshal As Control
    Private Shared current As ProgramWindow

    ''' <summary>One window thread for the whole run, as a program has one.</summary>
    Private Shared Sub StartWindowThread()
        If marshal IsNot Nothing Then Return
        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(
            Sub()
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
                marshal = New Control
                marshal.CreateControl()
                Dim handle = marshal.Handle
                Dim timer As New Windows.Forms.Timer With {.Interval = 100}
                AddHandler timer.Tick, Sub() current.CloseDialogs()
                timer.Start()
                AddHandler Application.ThreadException, Sub(s, e) current.Messages.Add("Exception: " & e.Exception.ToString())
                ready.Set()
                Application.Run()
            End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()
    End Sub

    Private Sub CloseDialogs()
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                SyncLock Messages
                    Messages.Add(f.Text & ": " & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                End SyncLock
                f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf f.GetType().Name = "DialogForm" AndAlso f.Visible Then
                Dim dialog = DirectCast(f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), FolderBrowserDialog)
                If Folders.Count = 0 Then
                    f.DialogResult = DialogResult.Cancel
                Else
                    dialog.SelectedPath = Folders.Dequeue()
                    f.DialogResult = DialogResult.OK
                End If
            End If
        Next
    End Sub

    ''' <summary>A CAD part file X-1 of that revision, which the server lacks.</summary>
    Public Shared Function NewPart(revision As String) As String
        Dim part = Path.Combine(Scratch(), "X-1.CATPart")
        File.WriteAllText(part, "<Part PartNumber=""X-1"" Revision=""" & revision & """/>")
        Return part
    End Function

    Private Shared Function Scratch() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "cic-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Changes the server copy's database file, as another program would.</summary>
    Public Sub EditServer(change As Action(Of XmlDocument))
        Dim db As New XmlDocument
        db.Load(Path.Combine(Server, "PLM.xml"))
        change(db)
        db.Save(Path.Combine(Server, "PLM.xml"))
    End Sub

    Public Function Database() As XmlDocument
        Dim db As New XmlDocument
        db.Load(Path.Combine(Server, "PLM.xml"))
        Return db
    End Function

    ''' <summary>Runs on the window's thread, as the user's own actions do.</summary>
    Public Sub Run(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Control(Of T As Control)(name As String) As T
        Return DirectCast(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Function Status(name As String) As String
        Dim text As String = Nothing
        Run(Sub() text = Control(Of StatusStrip)("StatusStrip1").Items(name).Text)
        Return text
    End Function

    Public Sub Click(name As String)
        Run(Sub() Control(Of Button)(name).PerformClick())
    End Sub

    Public Sub Type(name As String, text As String)
        Run(Sub() Control(Of Control)(name).Text = text)
    End Sub

    Public Sub PressEnter(name As String)
        Run(Sub() GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Control(Of Control)(name), {New KeyEventArgs(Keys.Enter)}))
    End Sub

    Public Sub Connect(Optional password As String = "innovator")
        Type("TBPassword", password)
        Click("BtLogin")
    End Sub

    ''' <summary>The cells of a grid, one array a row.</summary>
    Public Function Rows(grid As String) As List(Of String())
        Dim result As New List(Of String())
        Run(Sub()
                For Each row As DataGridViewRow In Control(Of DataGridView)(grid).Rows
                    result.Add(row.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)).ToArray())
                Next
            End Sub)
        Return result
    End Function

    ''' <summary>Points at the row of the item, chooses its revision, right-clicks it and returns
    ''' the menu that the program showed; on the window's thread.</summary>
    Private Function OpenMenu(itemNumber As String, revision As String) As ContextMenuStrip
        Dim grid = Control(Of DataGridView)("DataGridViewSearch")
        Dim row = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("item_number").Value) = itemNumber)
        If revision IsNot Nothing Then row.Cells("generation").Value = revision
        GetType(DataGridView).GetMethod("OnCellMouseEnter", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New DataGridViewCellEventArgs(2, row.Index)})
        Dim click As New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0)
        GetType(DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New DataGridViewCellMouseEventArgs(2, row.Index, 10, 10, click)})
        If Not row.ContextMenuStrip.Visible Then Throw New InvalidOperationException("No menu opened on " & itemNumber)
        Return row.ContextMenuStrip
    End Function

    ''' <summary>Opens the row's menu and clicks the entry.</summary>
    Public Sub Menu(itemNumber As String, entry As String, Optional revision As String = Nothing)
        Run(Sub()
                Dim strip = OpenMenu(itemNumber, revision)
                ' A click with the pointer raises the menu's ItemClicked, as here.
                Dim item = strip.Items(entry)
                If Not item.Enabled Then Throw New InvalidOperationException(entry & " is disabled")
                GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(strip, {New ToolStripItemClickedEventArgs(item)})
            End Sub)
    End Sub

    Public Function MenuEntryEnabled(itemNumber As String, entry As String) As Boolean
        Dim enabled As Boolean
        Run(Sub()
                Dim strip = OpenMenu(itemNumber, Nothing)
                enabled = strip.Items(entry).Enabled
                strip.Close()
            End Sub)
        Return enabled
    End Function

    ''' <summary>Waits for a message box whose text holds the words, and returns it.</summary>
    Public Function WaitForMessage(words As String) As String
        Dim deadline = DateTime.Now.AddSeconds(20)
        While DateTime.Now < deadline
            SyncLock Messages
                Dim found = Messages.FirstOrDefault(Function(m) m.Contains(words))
                If found IsNot Nothing Then Return found
            End SyncLock
            Thread.Sleep(100)
        End While
        Throw New TimeoutException("No message with '" & words & "' among: " & String.Join(" | ", Messages))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Run(Sub() Form.Close())
    End Sub
End Class

''' <summary>
''' NUnit tests that drive the Form2 registration window on an STA thread. SetUp builds the window
''' through the application's own OnCreateMainForm by reflection. It then points the window's
''' private path field at a fresh temp directory, shows the window and starts a timer. Register
''' fills the three text boxes and clicks Button1. While a box from that click is open, the timer's
''' ticks record its Text in boxes and close it, so each test checks messages without anyone at the
''' screen. TearDown stops the timer, closes the window and removes the directory.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Form2Tests
    Private dir As String
    Private form As Form2
    ''' <summary>
    ''' Every recorded box Text in opening order. SetUp clears it, so each test sees only its own
    ''' boxes.
    ''' </summary>
    Private boxes As New Collections.Generic.List(Of String)
    ''' <summary>
    ''' This timer raises Tick and has an Interval, so it is a Windows Forms timer. Its ticks come
    ''' through the message loop, including the loop a modal box runs while PerformClick is still
    ''' blocked.
    ''' </summary>
    WithEvents closer As New Timer With {.Interval = 100}

    ' Opens the window as the program does: My.MyApplication creates its main form.
    <SetUp>
    Public Sub SetUp()
        dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' The onerror folder exists before any test, and FaultIsLogged reads error.txt from it.
        Directory.CreateDirectory(Path.Combine(dir, "ES_Shutdown_Scheduler", "onerror"))
        Dim app = GetType(Form2).Assembly.GetType("esss.My.MyApplication")
        ' The True argument lets CreateInstance use a non-public constructor.
        Dim instance = Activator.CreateInstance(app, True)
        app.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(instance, Nothing)
        form = app.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(instance)
        ' The path is replaced before Show, so anything the window writes, such as
        ' onerror\error.txt, goes under dir.
        GetType(Form2).GetField("path", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, dir)
        form.Show()
        ' Handles Load and the first paint before a test touches any control.
        Application.DoEvents()
        boxes.Clear()
        closer.Start()
    End Sub

    <TearDown>
    Public Sub TearDown()
        closer.Stop()
        form.Close()
        Directory.Delete(dir, True)
    End Sub

    ' Notes and closes every message box or dialog that opens over the window.
    Private Sub closer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles closer.Tick
        ' ToList takes a snapshot because Close removes forms from OpenForms, and that would break
        ' a live enumeration.
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList()
            boxes.Add(box.Text)
            box.Close()
        Next
    End Sub

    Private Function Field(ByVal name As String) As Control
        ' Passing True searches nested containers too. Indexing the result with (0) throws if no
        ' control has that name.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Sub Register(ByVal email As String, ByVal name As String, ByVal serial As String)
        Field("txtemail").Text = email
        Field("txtname").Text = name
        Field("txtserial").Text = serial
        ' PerformClick runs the handler synchronously. A box shown there blocks this line until
        ' closer closes it.
        CType(Field("Button1"), Button).PerformClick()
        Application.DoEvents()
    End Sub

    <Test>
    Public Sub WindowOpensReadyToRegister()
        Assert.That(form.Text, [Is].EqualTo("Registration Form"))
        Assert.That(Field("Label7").Text, [Is].EqualTo("Status: N/A"))
        Assert.That(CType(Field("PictureBox1"), PictureBox).Image, [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The last argument is what the three boxes hold afterwards, as email|name|serial. A bad email
    ''' clears only the email and a one-letter name clears only the name. A nine-character key, or
    ''' an x where @ was, clears all three.
    ''' </summary>
    <TestCase("mail", "Al", "12@4567890", "Invalid Email", "|Al|12@4567890")>
    <TestCase("a@b", "A", "12@4567890", "Name must contain atleast 2 letters", "a@b||12@4567890")>
    <TestCase("a@b", "Al", "12@456789", "Invalid Registration key", "||")>
    <TestCase("a@b", "Al", "12x4567890", "Invalid Registration key", "||")>
    Public Sub InvalidDetailsAreRefused(ByVal email As String, ByVal name As String, ByVal serial As String, ByVal message As String, ByVal left As String)
        Register(email, name, serial)
        ' Exactly one box opened, and its Text is the expected message.
        Assert.That(boxes, [Is].EqualTo({message}))
        Assert.That(Field("txtemail").Text & "|" & Field("txtname").Text & "|" & Field("txtserial").Text, [Is].EqualTo(left))
        Assert.That(Field("Button1").Enabled, [Is].True)
    End Sub

    <Test>
    Public Sub ValidDetailsGoToTheServer()
        Register("a@b", "Al", "12@4567890")
        Assert.That(boxes, [Is].Empty)
        Assert.That(Field("Label7").Text, [Is].EqualTo("Status: Working.."))
        Assert.That(Field("Button1").Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub FaultIsLogged()
        ' An email of just "@" makes the click handler fail with IndexOutOfRangeException. The
        ' handler shows one box and writes the failure to the log.
        Register("@", "Al", "12@4567890")
        Assert.That(boxes.Count, [Is].EqualTo(1))
        Assert.That(File.ReadAllText(Path.Combine(dir, "ES_Shutdown_Scheduler", "onerror", "error.txt")), Does.Contain("Main App Interface (Registration 1) - System.IndexOutOfRangeException"))
    End Sub

    <Test>
    Public Sub TermsLinkOpensTheTerms()
        Dim link = CType(Field("LinkLabel2"), LinkLabel)
        ' OnLinkClicked is protected, so it is invoked by reflection with the first link to raise
        ' LinkClicked as a real click would.
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        ' Single fails if no Dialog4 is open or if more than one is.
        Dim dialog = Application.OpenForms.Cast(Of Form).Single(Function(f) TypeOf f Is Dialog4)
        Assert.That(dialog.Text, [Is].EqualTo("Terms and Conditions"))
        CType(dialog.Controls.Find("OK_Button", True)(0), Button).PerformClick()
        ' OK_Button's handler closes the dialog, which leaves it hidden.
        Assert.That(dialog.Visible, [Is].False)
    End Sub
End Class

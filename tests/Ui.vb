Imports System.Configuration
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the program's forms inside one message loop, as a user would, and answers its message boxes.
Public Module Ui
    ' Mono's Windows Forms serves one GUI thread a process (tests/run starts one process a test): the forms
    ' live on this thread, whose loop starts anew when the main window's Application.Exit ends it.
    Private ReadOnly uiThread As Control = StartUiThread()

    Private Function StartUiThread() As Control
        Dim marshal As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim thread As New Thread(
            Sub()
                marshal = New Control()
                marshal.CreateControl()
                ready.Set()
                Do ' the main window's Application.Exit ends a loop: start the next one
                    Application.Run()
                Loop
            End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.Wait()
        Return marshal
    End Function

    ' Runs the script on the UI thread; with startProgram, inside the program's own start (Form2.Main).
    Public Sub Run(script As Func(Of Task), Optional startProgram As Boolean = False)
        Dim failure As Exception = Nothing
        Dim finished As New ManualResetEventSlim()
        Dim runScript As Action =
            Async Sub()
                Try
                    Await script()
                Catch ex As Exception
                    failure = ex
                End Try
                Try
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
                        If Not f.IsDisposed Then f.Close()
                    Next
                Finally
                    finished.Set()
                End Try
            End Sub
        uiThread.BeginInvoke(New Action(
            Sub()
                If Not startProgram Then
                    runScript()
                    Return
                End If
                Dim starter As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler starter.Tick, Sub()
                                             starter.Stop()
                                             runScript()
                                         End Sub
                starter.Start()
                GetType(Form2).Assembly.EntryPoint.Invoke(Nothing, Nothing)
            End Sub))
        Assert.True(finished.Wait(TimeSpan.FromMinutes(2)), "the UI script did not finish")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Public Async Function Until(condition As Func(Of Boolean), what As String) As Task
        Dim deadline As Date = Date.Now.AddSeconds(20)
        While Not condition()
            If Date.Now > deadline Then Throw New TimeoutException($"waited in vain for {what}; open: {String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Name))}")
            Await Task.Delay(20)
        End While
    End Function

    Public Function Open(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
    End Function

    Public Async Function WaitForm(Of T As Form)() As Task(Of T)
        Await Until(Function() Open(Of T)() IsNot Nothing, GetType(T).Name)
        Return Open(Of T)()
    End Function

    ' Waits for the next message box, closes it and gives its text.
    Public Async Function Message() As Task(Of String)
        Dim box As Form = Nothing
        Await Until(Function()
                        box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                        Return box IsNot Nothing
                    End Function, "a message box")
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        box.Close()
        Await Until(Function() Not Application.OpenForms.Cast(Of Form)().Contains(box), "the message box to close")
        Await Task.Delay(50) ' the code after MessageBox.Show runs on
        Return text
    End Function

    ' Clicks from the message loop, so that a dialog the click opens does not hold up the script.
    Public Sub Click(button As Button)
        button.BeginInvoke(New Action(AddressOf button.PerformClick))
    End Sub

    ' Enters the box (clearing a placeholder), types the text and leaves it.
    Public Sub Type(box As TextBox, text As String)
        Raise(box, "OnEnter", EventArgs.Empty)
        box.Text = text
        Raise(box, "OnLeave", EventArgs.Empty)
    End Sub

    Public Sub Raise(control As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub

    ' What the field holds for the program: nothing while it shows its placeholder.
    Public Function RealText(box As TextBox) As String
        Return If(CStr(box.Tag) = "placeholder", "", box.Text)
    End Function

    ' Points the form's connection string at a port where no database answers.
    Public Sub Unreachable(form As Form)
        form.GetType().GetField("connStr", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, "server=127.0.0.1;port=1;database=anquanziliaodown2028;user=anquan_app")
    End Sub

    ' A control or value that the form keeps to itself.
    Public Function Member(Of T)(owner As Object, name As String) As T
        Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
        Dim prop As PropertyInfo = owner.GetType().GetProperty(name, flags)
        Return CType(If(prop IsNot Nothing, prop.GetValue(owner), owner.GetType().GetField(name, flags).GetValue(owner)), T)
    End Function
End Module

' The program's database, through the connection string of its App.config.
Public Module Db
    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("anquanDb").ConnectionString),
              cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub AddUser(name As String, password As String, Optional vip As Integer = 0, Optional enddate As Object = Nothing)
        Scalar("DELETE FROM yonghu WHERE name=@p0", name)
        Scalar("INSERT INTO yonghu(name, password, email, ipdizhi, vip, enddate) VALUES(@p0, MD5(@p1), @p2, @p3, @p4, @p5)",
               name, password, name & "@test.cn", "192.0.2.1", vip, enddate)
    End Sub
End Module

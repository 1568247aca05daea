Imports System.Threading

''' <summary>
''' Runs the program's main window on a UI thread of its own, with a message loop, the way the
''' program runs it; the tests reach its controls through OnUi.
''' </summary>
Public Class WindowFixture
    Implements IDisposable

    Friend Form As MainFrm

    ''' <summary>The program's default form instances of the calling thread.</summary>
    Friend Shared ReadOnly Property Forms() As Global.PelroZo.QDInstrumentServer.My.MyProject.MyForms
        Get
            Return Global.PelroZo.QDInstrumentServer.My.MyProject.Forms
        End Get
    End Property
    Private ReadOnly UiThread As Thread

    Public Sub New()
        Dim shown As New ManualResetEvent(False)
        UiThread = New Thread(Sub()
                                  Form = Forms.MainFrm
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        Assert.True(shown.WaitOne(60000), "the main window did not open")
    End Sub

    Friend Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Friend Sub OnUi(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>Starts an action that opens a modal window, without waiting for it.</summary>
    Friend Function Start(ByVal a As Action) As IAsyncResult
        Return Form.BeginInvoke(a)
    End Function

    ''' <summary>Waits until an action begun by Start has returned.</summary>
    Friend Sub Finish(ByVal started As IAsyncResult)
        Assert.True(started.AsyncWaitHandle.WaitOne(30000), "the action did not return")
        Form.EndInvoke(started)
    End Sub

    ''' <summary>Waits until the UI thread sees the condition hold.</summary>
    Friend Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal what As String = "condition")
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        While Not OnUi(condition)
            If DateTime.Now > deadline Then Throw New TimeoutException(what)
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Closes the open message box and returns its caption and text.</summary>
    Friend Function DismissMessageBox() As String
        Dim box As Form = Nothing
        WaitUntil(Function()
                      box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox"))
                      Return box IsNot Nothing
                  End Function, "message box")
        Return OnUi(Function()
                        Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Dim text As String = box.Text & ": " & If(field Is Nothing, "", CStr(field.GetValue(box)))
                        box.Controls.OfType(Of Button)().First().PerformClick()
                        Return text
                    End Function)
    End Function

    Friend Function Ended() As Boolean
        Return UiThread.Join(60000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then OnUi(Sub() Form.Close())
        UiThread.Join(60000)
    End Sub

End Class

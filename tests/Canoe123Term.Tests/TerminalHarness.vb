' Test helper: runs the terminal's main window as the program starts it, on its own UI thread
' under Xvfb, runs code on that thread, and drives controls through their own input handlers.
Imports System.Reflection
Imports System.Threading
Imports C1.Win.C1FlexGrid

' One window at a time: they share the UDP ports and the settings.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class TerminalHarness
    Implements IDisposable

    Private mForm As frmTerminal
    Private mError As Exception
    Private ReadOnly mThread As Thread

    ''' <summary>Creates the main window as the program does (My.Forms) and shows it.</summary>
    Public Sub New()
        Dim shown As New ManualResetEventSlim(False)
        mThread = New Thread(Sub()
                                 ' An error on the UI thread fails the test instead of opening a dialog.
                                 AddHandler Application.ThreadException, Sub(s, e) mError = If(mError, e.Exception)
                                 Try
                                     mForm = Global.Canoe123Term.My.MyProject.Forms.frmTerminal
                                     AddHandler mForm.Shown, Sub() shown.Set()
                                     Application.Run(mForm)
                                 Catch ex As Exception
                                     mError = ex
                                     shown.Set()
                                 End Try
                             End Sub)
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.IsBackground = True
        mThread.Start()
        If Not shown.Wait(30000) Then Throw New TimeoutException("frmTerminal did not show")
        If mError IsNot Nothing Then Throw New Exception("frmTerminal failed to start", mError)
    End Sub

    Public ReadOnly Property Form As frmTerminal
        Get
            Return mForm
        End Get
    End Property

    ''' <summary>Runs a function on the UI thread and returns its result.</summary>
    Public Function Invoke(Of T)(ByVal fn As Func(Of T)) As T
        Return CType(mForm.Invoke(fn), T)
    End Function

    Public Sub Invoke(ByVal action As Action)
        mForm.Invoke(action)
    End Sub

    ''' <summary>Calls a control's protected input handler (OnKeyDown, OnMouseDown, OnClick ...) on the UI thread.</summary>
    Public Shared Sub Raise(ByVal target As Control, ByVal handler As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {e.GetType}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>A user's click on a grid cell: mouse down, click, mouse up at the cell's centre.</summary>
    Public Sub ClickCell(ByVal grid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Invoke(Sub()
                   Dim rc As Rectangle = grid.GetCellRect(row, col)
                   Dim e As New MouseEventArgs(button, 1, rc.X + rc.Width \ 2, rc.Y + rc.Height \ 2, 0)
                   Raise(grid, "OnMouseDown", e)
                   Raise(grid, "OnClick", e)
                   Raise(grid, "OnMouseUp", e)
               End Sub)
    End Sub

    ''' <summary>A user's key stroke on a control: key down, the typed character if any, key up.</summary>
    Public Sub PressKey(ByVal target As Control, ByVal key As Keys, Optional ByVal typed As Char = Nothing)
        Invoke(Sub()
                   Raise(target, "OnKeyDown", New KeyEventArgs(key))
                   If typed <> Nothing Then Raise(target, "OnKeyPress", New KeyPressEventArgs(typed))
                   Raise(target, "OnKeyUp", New KeyEventArgs(key))
               End Sub)
    End Sub

    ''' <summary>Closes the window, answering its question (Quit?) with the given button; True when it closed.</summary>
    Public Function Close(Optional ByVal answer As DialogResult = DialogResult.Yes) As Boolean
        If mForm Is Nothing OrElse mForm.IsDisposed Then Return True
        Invoke(Sub()
                   Dim answering As New System.Windows.Forms.Timer With {.Interval = 200}
                   AddHandler answering.Tick, Sub()
                                                  For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                      If f IsNot mForm AndAlso f.Modal Then f.DialogResult = answer
                                                  Next
                                              End Sub
                   answering.Start()
                   mForm.Close()
                   answering.Dispose()
               End Sub)
        Return mThread.Join(If(answer = DialogResult.Yes, 10000, 0))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Close() Then Invoke(Sub() mForm.Dispose())
        If mError IsNot Nothing Then Throw New Exception("Error on the UI thread", mError)
    End Sub
End Class

Imports System.Reflection
Imports System.Threading

''' <summary>
''' Works the program's windows as a user would, from the test thread: a click is posted to the
''' window's own thread (a modal dialog it opens keeps that thread busy), then the test waits for
''' the dialog to appear among the open forms. Controls and menu items are found by their names.
''' </summary>
Public Module ProgramDriver

    Public Function WaitFor(ByVal fnCondition As Func(Of Boolean), Optional ByVal intSeconds As Integer = 20) As Boolean
        Dim dtmStart As Date = Now
        While Now.Subtract(dtmStart).TotalSeconds < intSeconds
            If fnCondition() Then Return True
            Thread.Sleep(50)
        End While
        Return fnCondition()
    End Function

    ''' <summary>The newest open form that fits, once it is visible.</summary>
    Public Function WaitForForm(ByVal fnFits As Func(Of Form, Boolean), Optional ByVal intSeconds As Integer = 20) As Form
        Dim objFound As Form = Nothing
        WaitFor(Function()
                    For Each objForm As Form In Application.OpenForms.Cast(Of Form).ToArray.Reverse
                        If fnFits(objForm) AndAlso objForm.Visible AndAlso objForm.IsHandleCreated Then objFound = objForm : Return True
                    Next
                    Return False
                End Function, intSeconds)
        ' A dialog's window may be made anew while it is being shown: give it time to settle.
        If objFound IsNot Nothing Then Thread.Sleep(300)
        If objFound Is Nothing Then Throw New TimeoutException("No such window opened; open: " & String.Join(", ", Application.OpenForms.Cast(Of Form).Select(Function(f) f.GetType.FullName & " [" & f.Text & "]")))
        Return objFound
    End Function

    Public Function WaitForForm(Of T As Form)(Optional ByVal intSeconds As Integer = 20) As T
        Return CType(WaitForForm(Function(f) TypeOf f Is T, intSeconds), T)
    End Function

    Public Sub WaitUntilClosed(ByVal objForm As Form, Optional ByVal intSeconds As Integer = 20)
        If Not WaitFor(Function() objForm.IsDisposed OrElse Not objForm.Visible, intSeconds) Then Throw New TimeoutException(objForm.Text & " did not close")
    End Sub

    Public Function OnUI(Of T)(ByVal objForm As Form, ByVal fnWork As Func(Of T)) As T
        Return CType(objForm.Invoke(fnWork), T)
    End Function

    Public Sub OnUI(ByVal objForm As Form, ByVal subWork As Action)
        objForm.Invoke(subWork)
    End Sub

    ''' <summary>A control or component of a form, by the name the form declares it with.</summary>
    Public Function Member(Of T)(ByVal objForm As Form, ByVal strName As String) As T
        Dim objProperty As PropertyInfo = objForm.GetType.GetProperty(strName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If objProperty Is Nothing Then Throw New ArgumentException(objForm.GetType.Name & " has no " & strName)
        Return CType(objProperty.GetValue(objForm, Nothing), T)
    End Function

    ''' <summary>Clicks a button or menu item without waiting for what it opens.</summary>
    Public Sub Click(ByVal objForm As Form, ByVal strName As String)
        Dim objTarget As Object = Member(Of Object)(objForm, strName)
        objForm.BeginInvoke(New Action(Sub()
                                           If TypeOf objTarget Is ToolStripItem Then
                                               CType(objTarget, ToolStripItem).PerformClick()
                                           ElseIf TypeOf objTarget Is MenuItem Then
                                               CType(objTarget, MenuItem).PerformClick()
                                           Else
                                               CType(objTarget, Button).PerformClick()
                                           End If
                                       End Sub))
    End Sub

    Public Sub SetText(ByVal objForm As Form, ByVal strName As String, ByVal strText As String)
        OnUI(objForm, Sub() Member(Of Control)(objForm, strName).Text = strText)
    End Sub

    Public Function IsMessageBox(ByVal objForm As Form) As Boolean
        Return objForm.GetType.FullName.Contains("MessageBox")
    End Function

    ''' <summary>The text a message box shows.</summary>
    Public Function MessageText(ByVal objBox As Form) As String
        For Each objField As FieldInfo In objBox.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If objField.FieldType Is GetType(String) AndAlso objField.Name.Contains("text") Then Return CStr(objField.GetValue(objBox))
        Next
        Return ""
    End Function

    ''' <summary>Waits for a message box, presses one of its buttons and returns its text.</summary>
    Public Function AnswerMessage(Optional ByVal strButton As String = "OK") As String
        Dim objBox As Form = WaitForForm(AddressOf IsMessageBox)
        Dim strText As String = MessageText(objBox)
        PressButton(objBox, strButton)
        WaitUntilClosed(objBox)
        Return strText
    End Function

    Public Sub PressButton(ByVal objForm As Form, ByVal strButton As String)
        objForm.BeginInvoke(New Action(Sub()
                                           For Each objButton As Button In AllControls(objForm).OfType(Of Button)()
                                               If objButton.Text.Replace("&", "") = strButton Then objButton.PerformClick() : Exit For
                                           Next
                                       End Sub))
    End Sub

    Public Function AllControls(ByVal objParent As Control) As IEnumerable(Of Control)
        Return objParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>Picks a file in an open or save dialog: its name typed in, then the named button.</summary>
    Public Sub ChooseFile(ByVal strPath As String, ByVal strButton As String)
        Dim objDialog As Form = WaitForForm(Function(f) f.GetType.FullName.Contains("CommonDialog"))
        OnUI(objDialog, Sub()
                            Dim objLabel As Control = AllControls(objDialog).First(Function(c) c.Text = "File name:")
                            Dim objName As Control = AllControls(objDialog).OfType(Of ComboBox).OrderBy(Function(c) Math.Abs(c.Top - objLabel.Top)).First
                            objName.Text = strPath
                        End Sub)
        PressButton(objDialog, strButton)
        WaitUntilClosed(objDialog)
    End Sub

End Module

''' <summary>The test classes that work the running program share it: it is started once a test run.</summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of RunningProgram)
End Class

''' <summary>
''' The program itself, started once through its own entry point (the application framework makes
''' Main the main form) on a thread of its own, from the folder the tests run in, with a settings
''' file that keeps traffic on this machine. Its data folders start empty.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly BetaMessage As String
    Public ReadOnly PropertiesPrompted As Boolean
    Public ReadOnly MainForm As Main
    Private ReadOnly thrProgram As Thread

    Public Sub New()
        Me.New("[Telnet]" & vbCrLf & "Use External DNS=True" & vbCrLf, "W1TST")
    End Sub

    ''' <summary>Starts the program with these settings; without a callsign in them it asks for strCallsign.</summary>
    Friend Sub New(ByVal strSettings As String, ByVal strCallsign As String)
        For Each strFolder As String In {"Data", "Messages", "Logs", "MMTemp"}
            If Directory.Exists(Path.Combine(Folder, strFolder)) Then Directory.Delete(Path.Combine(Folder, strFolder), True)
        Next
        File.WriteAllText(Path.Combine(Folder, "RMS Express.ini"), strSettings)
        thrProgram = New Thread(Sub() GetType(Main).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        thrProgram.SetApartmentState(ApartmentState.STA)
        thrProgram.IsBackground = True
        thrProgram.Start()

        BetaMessage = AnswerMessage()
        If Not strSettings.Contains("Callsign=") Then
            Dim dlgProperties As SiteProperties = WaitForForm(Of SiteProperties)()
            PropertiesPrompted = True
            SetText(dlgProperties, "txtCallsign", strCallsign)
            SetText(dlgProperties, "txtGridSquare", "FN42")
            Click(dlgProperties, "btnUpdate")
            WaitUntilClosed(dlgProperties)
        End If
        MainForm = WaitForForm(Of Main)()
        WaitFor(Function() objExpressDatabase IsNot Nothing AndAlso OnUI(MainForm, Function() MainForm.Text.Contains(strCallsign)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        OnUI(MainForm, Sub() MainForm.Close())
        thrProgram.Join(10000)
    End Sub

End Class

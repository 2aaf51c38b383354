Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>Answers the plug-in's dialogs as a user would: a timer on the test's thread finds the dialog on top.</summary>
Friend Module Dialogs

    Friend ReadOnly Strings As New Resources.ResourceManager("REX.DRevit2Robot.Resources", GetType(REX.DRevit2Robot.RevitTransfer).Assembly)

    ''' <summary>
    ''' Runs start; each time another dialog comes on top, answer gets it, on the dialog's thread, with how many times a
    ''' dialog of its class has come on top. Returns the dialogs in turn: class name and, for a message box, its text.
    ''' A dialog left unanswered for a minute is closed, so that a failing test ends.
    ''' </summary>
    Function Drive(start As Action, answer As Action(Of Form, Integer)) As List(Of String)
        Dim seen As New List(Of String)
        Dim last As Form = Nothing
        Dim unchanged As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim top As Form = Nothing
                    Try
                        top = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.GetType().Name <> "ProgressForm")
                    Catch ex As InvalidOperationException
                        Return ' a dialog of another thread came or went meanwhile
                    End Try
                    If top Is last AndAlso top IsNot Nothing AndAlso unchanged.Elapsed.TotalSeconds > 60 Then top.BeginInvoke(Sub() top.Close())
                    If top Is Nothing OrElse top Is last Then Return
                    last = top
                    unchanged.Restart()
                    Dim text As FieldInfo = top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    seen.Add(top.GetType().Name & If(text Is Nothing, "", ": " & CStr(text.GetValue(top))))
                    Dim count As Integer = seen.Where(Function(s) s.Split(":"c)(0) = top.GetType().Name).Count()
                    top.BeginInvoke(Sub() answer(top, count))
                End Sub
            timer.Start()
            start()
        End Using
        Return seen
    End Function

    Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Function Has(form As Form, caption As String) As Boolean
        Return AllControls(form).Any(Function(c) c.Text.Replace("&", "") = caption)
    End Function

    ''' <summary>Checks a radio button or check box, or presses a button, found by its name or else by its caption.</summary>
    Sub Click(form As Form, name As String)
        Dim control As Control = If(AllControls(form).FirstOrDefault(Function(c) c.Name = name), AllControls(form).First(Function(c) c.Text.Replace("&", "") = name))
        If TypeOf control Is RadioButton Then
            CType(control, RadioButton).Checked = True
        ElseIf TypeOf control Is CheckBox Then
            CType(control, CheckBox).Checked = True
        Else
            CType(control, IButtonControl).PerformClick()
        End If
    End Sub

    ''' <summary>Types a file name into a file dialog and accepts it; Nothing cancels it.</summary>
    Sub PickFile(form As Form, path As String)
        If path Is Nothing Then
            Click(form, "Cancel")
            Return
        End If
        AllControls(form).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
        Click(form, If(Has(form, "Save"), "Save", "Open"))
    End Sub

    ''' <summary>
    ''' What a user answers to the message boxes: Yes to the questions, No to seeing the report, OK else. Any other
    ''' dialog is not expected, and closed.
    ''' </summary>
    Sub Usual(form As Form)
        If form.GetType().Name <> "MessageBoxForm" Then
            form.Close()
            Return
        End If
        Dim text As String = CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form))
        If Has(form, "No") AndAlso {"R2R_FinishedMessage02", "R2R_FinishedMessage04", "R2R_FinishedMessage06"}.Any(Function(key) text.Contains(Strings.GetString(key))) Then
            Click(form, "No")
        Else
            Click(form, If(Has(form, "Yes"), "Yes", "OK"))
        End If
    End Sub

    Function TempFile(name As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & "-" & name)
    End Function

    ''' <summary>A copy of a file of the tests' folder (an example of stubs/Host/examples, a model of a test).</summary>
    Function Copy(name As String) As String
        Dim file As String = TempFile(name)
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), file)
        Return file
    End Function

End Module

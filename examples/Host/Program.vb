' The start: the ERP host's part. Runs a script of late-bound VB-like statements, one per line
' (grammar in README.md), creating the parts' COM classes with CreateObject and calling them late bound.
Module Program
    ''' <summary>
    ''' Script variables, keyed case-insensitively. Set lines fill it, and ArgList.StoreBack writes
    ''' ByRef results back into it. Eval looks up the first segment of every dotted expression here,
    ''' so an unknown name throws KeyNotFoundException, and Main prints that as an error line.
    ''' </summary>
    Private ReadOnly vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns 2 when no script path is given and 0 otherwise. A failing line does not stop the
    ''' script: its error is printed and the next line runs.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Host.exe script.txt [--confirm]")
            Return 2
        End If
        ' The flag may appear anywhere among the arguments. The timer starts before any line runs,
        ' so dialogs raised by the first job are already answered.
        If args.Contains("--confirm") Then ConfirmMessageBoxes()
        For Each raw In IO.File.ReadAllLines(args(0))
            Dim line = raw.Trim()
            ' Lines are trimmed first, so indented blank lines and indented apostrophe comments
            ' are skipped too.
            If line = "" OrElse line.StartsWith("'") Then Continue For
            Try
                RunLine(line)
            Catch ex As Exception
                ' Peels off reflection wrappers around the real failure, so the printed message is
                ' the one thrown by the part's own code.
                While (TypeOf ex Is Reflection.TargetInvocationException OrElse TypeOf ex Is TypeInitializationException) AndAlso ex.InnerException IsNot Nothing
                    ex = ex.InnerException
                End While
                Console.WriteLine("Error: " & ex.Message)
            End Try
        Next
        ' Forms a job left open (shown modeless, as inside the ERP) run until closed.
        If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
        Return 0
    End Function

    Private Sub RunLine(line As String)
        ' Example: "Set c = CreateObject(""A.B"")" drops the three letters of Set and splits at
        ' the first '='. This stores the new object as c and hooks its events.
        If StartsWord(line, "Set") Then
            Dim rest = line.Substring(3).Trim()
            Dim eq = rest.IndexOf("="c)
            Dim name = rest.Substring(0, eq).Trim()
            vars(name) = Eval(rest.Substring(eq + 1).Trim())
            ' Runs on every Set. Assigning one object under two names hooks it twice, so each of
            ' its events prints once per name.
            SinkEvents(name, vars(name))
        ElseIf StartsWord(line, "Print") Then
            Dim v = Eval(line.Substring(5).Trim())
            ' A String is IEnumerable too, so it is excluded and printed as text. Any other
            ' collection prints only its element count, and Nothing prints an empty line.
            If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                Console.WriteLine(DirectCast(v, IEnumerable).Cast(Of Object)().Count())
            Else
                Console.WriteLine(If(v Is Nothing, "", v.ToString()))
            End If
        ElseIf StartsWord(line, "Show") Then
            Show(Eval(line.Substring(4).Trim()))
        Else
            ' An '=' inside quotes or parentheses is not top level, so c.Do("a=b") is treated as a
            ' call. The check eq > 0 also rejects a line that starts with '='.
            Dim eq = TopLevelIndex(line, "="c)
            If eq > 0 Then
                Dim target = line.Substring(0, eq).Trim()
                Dim dot = TopLevelLastIndex(target, "."c)
                ' For "c.Url = 5": target is "c.Url" and the last top-level dot is at index 1. The
                ' property Url is set on the value of c to the Integer 5.
                NewLateBinding.LateSet(Eval(target.Substring(0, dot)), Nothing, target.Substring(dot + 1), {Eval(line.Substring(eq + 1).Trim())}, Nothing, Nothing)
            Else
                ' VB-style call without parentheses: "c.Run a, b" gives callee "c.Run" and argText
                ' "a, b". Spaces inside strings or parentheses do not split the line.
                Dim sp = TopLevelIndex(line, " "c)
                Dim callee = If(sp < 0, line, line.Substring(0, sp))
                Dim argText = If(sp < 0, "", line.Substring(sp + 1))
                ' A callee such as c.Do(1) or c.Item(1).Do(2) is evaluated as an expression, and
                ' its result is dropped.
                If callee.EndsWith(")") Then
                    Eval(line)
                Else
                    Dim dot = TopLevelLastIndex(callee, "."c)
                    Dim argv = EvalArgs(argText)
                    ' argv.CopyBack lets the binder report which arguments matched ByRef
                    ' parameters. The final True ignores the return value, and StoreBack then
                    ' copies those results into the script variables.
                    NewLateBinding.LateCall(Eval(callee.Substring(0, dot)), Nothing, callee.Substring(dot + 1), argv.Values, Nothing, Nothing, argv.CopyBack, True)
                    argv.StoreBack()
                End If
            End If
        End If
    End Sub

    ' --confirm: the user of the ERP answers each message box a job shows with its default button.
    Private Sub ConfirmMessageBoxes()
        ' A Windows Forms timer ticks on this thread's message loop. A modal dialog pumps that
        ' loop too, so Tick runs while a job's message box is waiting.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ' The forms are copied to a list first, because closing a form
                               ' removes it from OpenForms during the loop.
                               For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.Modal AndAlso f.GetType().FullName.Contains("MessageBox") Then
                                       ' Reads a non-public field by reflection. When the type has
                                       ' no such field, ?. yields Nothing and the form's caption
                                       ' is printed instead.
                                       Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
                                       Console.WriteLine("MessageBox: " & If(text, f.Text).ToString())
                                       f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

    ' The ERP sinks the events of the objects it keeps: each public event that a part's class declares prints a
    ' line "Event x.Name: arguments" when it is raised.
    Private Sub SinkEvents(name As String, o As Object)
        ' Objects whose type comes from the global assembly cache get no handlers, and neither
        ' does Nothing.
        If o Is Nothing OrElse o.GetType().Assembly.GlobalAssemblyCache Then Return
        ' Only events declared in the object's own assembly are hooked. Events inherited from
        ' framework base classes such as Control stay silent.
        For Each ev In o.GetType().GetEvents().Where(Function(e) e.DeclaringType.Assembly Is o.GetType().Assembly)
            ' Builds a delegate of the event's exact handler type. It has one typed parameter per
            ' parameter of the handler's Invoke method, because AddEventHandler accepts nothing
            ' else.
            Dim ps = ev.EventHandlerType.GetMethod("Invoke").GetParameters().Select(Function(p) Linq.Expressions.Expression.Parameter(p.ParameterType)).ToArray()
            Dim args = Linq.Expressions.Expression.NewArrayInit(GetType(Object), ps.Select(Function(p) Linq.Expressions.Expression.Convert(p, GetType(Object))))
            ' PrintEvent is found as a NonPublic Static method because module members are Shared.
            ' The constant first argument gives each handler its "variable.Event" label.
            Dim body = Linq.Expressions.Expression.Call(GetType(Program).GetMethod(NameOf(PrintEvent), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static),
                                                        Linq.Expressions.Expression.Constant(name & "." & ev.Name), args)
            ev.AddEventHandler(o, Linq.Expressions.Expression.Lambda(ev.EventHandlerType, body, ps).Compile())
        Next
    End Sub

    ' An argument object is shown by the values of its public properties (ErrorMessageArgs by its Error text).
    Private Sub PrintEvent(name As String, args As Object())
        Console.WriteLine("Event " & name & ": " & String.Join(", ", args.Select(AddressOf Describe)))
    End Sub

    Private Function Describe(a As Object) As String
        ' Simple values go through CStr, and Nothing becomes an empty string.
        If a Is Nothing OrElse TypeOf a Is String OrElse a.GetType().IsPrimitive OrElse TypeOf a Is Decimal OrElse TypeOf a Is Date Then Return CStr(a)
        If TypeOf a Is Exception Then Return DirectCast(a, Exception).Message
        Dim values As New List(Of String)
        ' Indexed properties are skipped because GetValue would need index arguments. Nested
        ' objects appear through Convert.ToString.
        For Each p In a.GetType().GetProperties().Where(Function(q) q.GetIndexParameters().Length = 0)
            Try
                Dim v = p.GetValue(a)
                values.Add(If(TypeOf v Is Exception, DirectCast(v, Exception).Message, Convert.ToString(v)))
            Catch ex As Reflection.TargetInvocationException
                values.Add(ex.InnerException.Message)   ' a getter that throws (Result of a failed job)
            End Try
        Next
        Return String.Join(", ", values)
    End Function

    Private Sub Show(o As Object)
        ' A Form is run as it is. Any other Control is docked into a new 900x600 window titled
        ' with its type name. Anything else fails the DirectCast, and Main reports the error.
        Dim frm = TryCast(o, Form)
        If frm Is Nothing Then
            frm = New Form With {.Width = 900, .Height = 600, .Text = o.GetType().FullName}
            Dim ctl = DirectCast(o, Control)
            ctl.Dock = DockStyle.Fill
            frm.Controls.Add(ctl)
        End If
        Application.Run(frm)
    End Sub

    ' Expression: literal, variable, CreateObject("ProgId"), or var.Member[(args)][.Member[(args)]]...
    Private Function Eval(text As String) As Object
        text = text.Trim()
        ' A quoted literal becomes a string. Doubled quotes collapse to one, so "a""b" gives a"b,
        ' and a quoted "True" stays a string.
        If text.StartsWith("""") AndAlso text.EndsWith("""") AndAlso text.Length >= 2 Then Return text.Substring(1, text.Length - 2).Replace("""""", """")
        ' Only the #yyyy-MM-dd# form is accepted. Any other date text throws FormatException from
        ' ParseExact.
        If text.StartsWith("#") AndAlso text.EndsWith("#") Then Return Date.ParseExact(text.Trim("#"c), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        If String.Equals(text, "True", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(text, "False", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(text, "Nothing", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim i As Integer, d As Double
        ' Integer is tried before Double. "5" becomes an Integer, while "5.0", "1e3" and integers
        ' outside the Int32 range become Double.
        If Integer.TryParse(text, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, i) Then Return i
        If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        If text.StartsWith("CreateObject(", StringComparison.OrdinalIgnoreCase) Then
            ' Example: CreateObject("A.B") has length 19, so Substring(13, 5) leaves "A.B" with
            ' its quotes. That inner text is evaluated, so a variable holding the ProgId works as
            ' well.
            Return Interaction.CreateObject(CStr(Eval(text.Substring(13, text.Length - 14))))
        End If
        ' The split is at top level, so dots inside string arguments or parentheses stay within
        ' one segment.
        Dim parts = SplitTopLevel(text, "."c)
        Dim current = vars(parts(0).Trim())
        For k = 1 To parts.Count - 1
            Dim p = parts(k).Trim()
            Dim paren = p.IndexOf("("c)
            Dim name = If(paren < 0, p, p.Substring(0, paren))
            ' For the segment Item(1), name is "Item" and the text between the parentheses is "1".
            ' The length p.Length - paren - 2 drops the closing parenthesis.
            Dim argv = EvalArgs(If(paren < 0, "", p.Substring(paren + 1, p.Length - paren - 2)))
            ' LateGet serves both properties and functions, and it reports ByRef arguments through
            ' CopyBack just as LateCall does.
            current = NewLateBinding.LateGet(current, Nothing, name, argv.Values, Nothing, Nothing, argv.CopyBack)
            argv.StoreBack()
        Next
        Return current
    End Function

    ' Arguments, with ByRef write-back into the variables that were passed.
    Private Class ArgList
        Public Values As Object()
        Public CopyBack As Boolean()
        Public Names As String()
        Public Sub StoreBack()
            For k = 0 To Values.Length - 1
                ' Writes back only when the argument was a variable and the binder still marks its
                ' slot as ByRef after the call.
                If Names(k) IsNot Nothing AndAlso CopyBack(k) Then vars(Names(k)) = Values(k)
            Next
        End Sub
    End Class

    Private Function EvalArgs(text As String) As ArgList
        ' An empty or blank argument text gives zero arguments, not a single empty one.
        Dim items = If(text.Trim() = "", New List(Of String), SplitTopLevel(text, ","c))
        Dim a As New ArgList With {.Values = New Object(items.Count - 1) {}, .CopyBack = New Boolean(items.Count - 1) {}, .Names = New String(items.Count - 1) {}}
        For k = 0 To items.Count - 1
            Dim t = items(k).Trim()
            a.Values(k) = Eval(t)
            ' Only an argument whose trimmed text is exactly a variable name gets write-back.
            ' Literals and member chains such as x.Name never do.
            If vars.ContainsKey(t) Then a.Names(k) = t : a.CopyBack(k) = True
        Next
        Return a
    End Function

    Private Function StartsWord(line As String, word As String) As Boolean
        ' The word must be followed by a space, so "Settings.X = 1" is not a Set line.
        Return line.StartsWith(word & " ", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Example: a.b("x.y").c split at '.' gives a, b("x.y") and c. Doubled quotes toggle the string
    ''' flag twice and so cancel out. The result always has at least one element, and a trailing
    ''' separator adds an empty last piece.
    ''' </summary>
    Private Function SplitTopLevel(text As String, sep As Char) As List(Of String)
        Dim result As New List(Of String)
        Dim depth = 0, inStr = False, start = 0
        For k = 0 To text.Length - 1
            Dim c = text(k)
            If c = """"c Then
                inStr = Not inStr
            ElseIf Not inStr Then
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If c = sep AndAlso depth = 0 Then result.Add(text.Substring(start, k - start)) : start = k + 1
            End If
        Next
        result.Add(text.Substring(start))
        Return result
    End Function

    Private Function TopLevelIndex(text As String, c As Char) As Integer
        Dim parts = SplitTopLevel(text, c)
        ' The length of the first piece is the index of the first top-level c. For "x.Url = 5"
        ' with '=' that is 6, and -1 when c does not occur at top level.
        Return If(parts.Count > 1, parts(0).Length, -1)
    End Function

    Private Function TopLevelLastIndex(text As String, c As Char) As Integer
        Dim parts = SplitTopLevel(text, c)
        ' The last piece's length, subtracted from the total length minus one, gives the index of
        ' the last top-level c. For "a.b(1).c" this is 8-1-1=6, and -1 when c does not occur.
        Return text.Length - parts(parts.Count - 1).Length - 1
    End Function
End Module

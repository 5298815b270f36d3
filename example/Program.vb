' The start: does the workflow host's part for one activity of the library and no more. It reads
' RunActivity.exe.config, adds the runtime services, puts the activity under a workflow root, sets
' the properties given as Name=Value, runs the workflow to its end and prints what came out.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Reflection
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports TORTERIO.PM.BasicActivities

Module Program

    ''' <summary>
    ''' Processes the arguments strictly left to right, so a Name=Value applies to whichever
    ''' activity was most recently named. Returns 2 for missing arguments, 1 when creating or
    ''' starting the workflow throws, and 0 otherwise.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: RunActivity <ActivityClass> [Name=Value ...] [+ChildClass [Name=Value ...]]")
            Console.Error.WriteLine("  Name=Value        sets a property of the activity (or of the workflow root, e.g. EventSenderId)")
            Console.Error.WriteLine("  EventParam.K=V    adds an event parameter; TagData.K=V adds a TagData entry")
            Console.Error.WriteLine("  +ChildClass       adds a child to the composite activity; later Name=Value go to that child")
            Return 2
        End If
        ' Configure without arguments reads the log4net section from the application's own config
        ' file, so logging is set up before any activity is created.
        log4net.Config.XmlConfigurator.Configure()

        Dim activity As Activity = CreateActivity(args(0))
        ' An activity class that is itself a BaseSequentialWorkflowActivity serves as the root
        ' directly. Any other class is wrapped in a new root, whose properties then act as the
        ' fallback for Name=Value.
        Dim root As BaseSequentialWorkflowActivity = TryCast(activity, BaseSequentialWorkflowActivity)
        If root Is Nothing Then
            root = New BaseSequentialWorkflowActivity()
            root.Activities.Add(activity)
        End If

        ' Starts as the main activity. Each +Child replaces it, so "A X=1 +B Y=2" sets X on A and
        ' Y on B.
        Dim target As Activity = activity
        For Each arg In args.Skip(1)
            If arg.StartsWith("+") Then
                target = CreateActivity(arg.Substring(1))
                ' Children always go to the first activity, never to the previous child. The
                ' DirectCast throws InvalidCastException when that first activity is not
                ' composite.
                DirectCast(activity, CompositeActivity).Activities.Add(target)
                Continue For
            End If
            Dim pos = arg.IndexOf("="c)
            ' A result of -1 (no '=') and 0 (empty name, as in "=5") are both rejected, while "X="
            ' is accepted and gives an empty value.
            If pos <= 0 Then Throw New ArgumentException("Expected Name=Value: " & arg)
            ' The split happens at the first '=', so the value keeps any later ones:
            ' "TagData.K=a=b" stores "a=b" under key K.
            SetProperty(root, target, arg.Substring(0, pos), arg.Substring(pos + 1))
        Next

        ' The Using disposes the runtime on every exit path, including the Return 1 inside the
        ' Catch.
        Using runtime As New WorkflowRuntime()
            runtime.AddService(New DefaultConfigurationService())
            ' The host's data source for the code that reads WorkflowHelper.m_ds (Counter.Dict).
            WorkflowHelper.m_ds = runtime.GetService(Of DefaultConfigurationService)().GetOrCreateDatasource("FM")
            runtime.AddService(New DelayConfigurationService())
            ' All services are added before StartRuntime.
            runtime.StartRuntime()
            Try
                ' Exceptions raised by CreateWorkflow or Start, such as validation failures, end
                ' the program with code 1, and no properties are printed.
                runtime.CreateWorkflow(root).Start()
            Catch ex As Exception
                Console.Error.WriteLine("Workflow ended with an error: " & ex.ToString())
                Return 1
            End Try
        End Using

        Print(activity)
        ' Only the last child named with + is printed.
        If target IsNot activity Then Print(target)
        Console.WriteLine("TagData:")
        If root.TagData IsNot Nothing Then
            For Each key As String In root.TagData.AllKeys
                Console.WriteLine("  {0} = {1}", key, root.TagData(key))
            Next
        End If
        Return 0
    End Function

    Private Function CreateActivity(name As String) As Activity
        ' Only the assembly that defines BaseSequentialWorkflowActivity is searched.
        Dim library = GetType(BaseSequentialWorkflowActivity).Assembly
        ' The full or the simple name matches, ignoring case. When two classes share a simple name
        ' in different namespaces, the first one in GetTypes order wins.
        Dim type = library.GetTypes().FirstOrDefault(Function(t) GetType(Activity).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso
                                                          (t.FullName.Equals(name, StringComparison.OrdinalIgnoreCase) OrElse t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
        If type Is Nothing Then Throw New ArgumentException("No activity class " & name & " in " & library.GetName().Name)
        ' The class needs a public parameterless constructor, otherwise Activator throws.
        Return DirectCast(Activator.CreateInstance(type), Activity)
    End Function

    ''' <summary>
    ''' EventParam.K and TagData.K go into the root's collections; any other name is a property (or
    ''' registered dependency property) of the activity, or else of the root. Condition=N gives a condition that holds for N passes.
    ''' </summary>
    Private Sub SetProperty(root As BaseSequentialWorkflowActivity, target As Activity, name As String, value As String)
        ' "EventParam." is 11 characters long, so "EventParam.Id=5" adds key "Id". Adding the same
        ' key twice keeps both values, and a lookup returns them comma-joined, as "a,b".
        If name.StartsWith("EventParam.", StringComparison.OrdinalIgnoreCase) Then
            If root.EventParam Is Nothing Then root.EventParam = New NameValueCollection()
            root.EventParam.Add(name.Substring(11), value)
            Return
        End If
        If name.StartsWith("TagData.", StringComparison.OrdinalIgnoreCase) Then
            ' "TagData." is 8 characters long, so the text after the dot becomes the key.
            root.TagData.Add(name.Substring(8), value)
            Return
        End If
        Dim owner As Object = target
        Dim prop = FindProperty(target.GetType(), name)
        ' A dependency property the activity registers without a property of its own.
        Dim dp = DependencyProperty.FromType(target.GetType()).FirstOrDefault(Function(d) d.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        ' A writable CLR property on the activity takes precedence. The registered dependency
        ' property is used only when no such property exists.
        If prop Is Nothing AndAlso dp IsNot Nothing Then
            target.SetValue(dp, ConvertValue(dp.PropertyType, value))
            Return
        End If
        ' Names unknown to the activity are looked up on the root, which lets root settings such
        ' as EventSenderId be given alongside activity properties.
        If prop Is Nothing Then
            owner = root
            prop = FindProperty(root.GetType(), name)
        End If
        If prop Is Nothing Then Throw New ArgumentException("No property " & name & " on " & target.GetType().Name)
        prop.SetValue(owner, ConvertValue(prop.PropertyType, value))
    End Sub

    Private Function FindProperty(type As Type, name As String) As PropertyInfo
        ' Only writable public instance properties count, matched ignoring case, and read-only
        ' ones are skipped.
        Return type.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.CanWrite AndAlso p.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function ConvertValue(type As Type, value As String) As Object
        ' The counter is captured by the handler and shared by every evaluation of this condition.
        ' With Condition=3 the first three evaluations return True and the fourth returns False,
        ' while Condition=0 never holds.
        If type Is GetType(ActivityCondition) Then
            Dim passes As Integer = CInt(value)
            Dim condition As New CodeCondition()
            Dim evaluated As Integer = 0
            AddHandler condition.Condition, Sub(sender, e)
                                                evaluated += 1
                                                e.Result = evaluated <= passes
                                            End Sub
            Return condition
        End If
        ' Byte arrays are set from the UTF-8 bytes of the text, and Print decodes them back the
        ' same way.
        If type Is GetType(Byte()) Then Return Text.Encoding.UTF8.GetBytes(value)
        If type Is GetType(Object) Then Return value
        ' The invariant culture keeps parsing independent of the machine locale, so "1.5" is read
        ' as one and a half.
        Return TypeDescriptor.GetConverter(type).ConvertFromInvariantString(value)
    End Function

    Private Sub Print(activity As Activity)
        Console.WriteLine("{0}:", activity.GetType().FullName)
        ' Properties declared directly on Activity or DependencyObject and indexed properties are
        ' left out, and the rest are listed sorted by name.
        For Each prop In activity.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0 AndAlso p.DeclaringType IsNot GetType(Activity) AndAlso p.DeclaringType IsNot GetType(DependencyObject)).OrderBy(Function(p) p.Name)
            Dim shown As String
            Try
                Dim value = prop.GetValue(activity)
                shown = If(value Is Nothing, "(nothing)", If(TypeOf value Is Byte(), Text.Encoding.UTF8.GetString(DirectCast(value, Byte())), If(TypeOf value Is Collections.IDictionary, String.Join(", ", DirectCast(value, Collections.IDictionary).Cast(Of Object)()), value.ToString())))
            Catch ex As Exception
                ' Reflection wraps a getter's exception in TargetInvocationException, so the inner
                ' exception's type name is shown where there is one.
                shown = "(" & If(ex.InnerException, ex).GetType().Name & ")"
            End Try
            Console.WriteLine("  {0} = {1}", prop.Name, shown)
        Next
    End Sub

End Module

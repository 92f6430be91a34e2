' FinHost: the host example. It does the application server's part and no more: opens the
' database service, logs a user in, creates a class of FennozaAWFinMain, hands it the service,
' optionally loads a row and sets properties, calls one method and prints what came back.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports AWSysBase
Imports Newtonsoft.Json

''' <summary>
''' Main turns the command line into a class name, an optional load and property settings, and a
''' list of method calls, then runs them on one object. OpenDatabase has to run first because it
''' sets objService, which CreateObject and TryBind hand to every created object and every SysServer
''' parameter. CallMethod picks an overload by letting TryBind bind the words, and TryBind relies on
''' ConvertArg, which can itself create and load objects through FindType and CreateObject.
''' objCurrent, set once the object exists, lets ConvertArg read @.PROPERTY values from it, and
''' ToJson with SimpleProperties prints what comes back.
''' </summary>
Module FinHost

    ''' <summary>
    ''' Printed to standard output with exit code 0 for -h or --help, and to standard error with
    ''' exit code 2 when fewer than two positional words remain after the options are taken out.
    ''' </summary>
    Private Const Usage As String =
        "usage: FinHost [--db FILE] [--dept NO] [--emp NO] CLASS [--load ID] [--set PROPERTY=VALUE]... METHOD [ARG]... [--then METHOD [ARG]...]..." & vbLf &
        "  --db FILE    SQLite database (default finhost.db; made from schema.sql when missing)" & vbLf &
        "  --dept NO    login department no. (LG_GetParaStr(100), default 01)" & vbLf &
        "  --emp NO     login employee no. (LG_GetParaStr(101), default 0001)" & vbLf &
        "  --load ID    call LoadFromDB(ID) on the object before METHOD" & vbLf &
        "  --set P=V    set property P (or PART.P) to V before METHOD (after --load)" & vbLf &
        "  --then       call a further METHOD on the same object" & vbLf &
        "  ARG          converted to the parameter's type; a,b,c for arrays and lists; null for Nothing;" & vbLf &
        "               @CLASS:ID for an object of CLASS loaded from row ID, @CLASS for a new one," & vbLf &
        "               @.PROPERTY for that property of the object; 'a,b' in single quotes for one String." & vbLf &
        "               A SysServer parameter is filled in by the host."

    Private objService As SysServer
    ''' <summary>
    ''' Set by Main only when an object is created; while it is Nothing, a word starting with @. is
    ''' not read as a property and is handled by the later branches of ConvertArg instead.
    ''' </summary>
    Private objCurrent As Object
    ''' <summary>
    ''' FindType searches only the public types of this assembly, the one that declares FinBankCash,
    ''' so only classes from it can be named on the command line.
    ''' </summary>
    Private ReadOnly asmLibrary As Assembly = GetType(Fennoza.AWFinMain.FinBankCash).Assembly

    ''' <summary>
    ''' Returns the process exit code: 0 when every call succeeded, 2 for usage, lookup and binding
    ''' errors, and 1 when an invoked method throws. Exceptions from LoadFromDB, from a property
    ''' setter or from converting a --set value are not caught here.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim strDb As String = "finhost.db", strDept As String = "01", strEmp As String = "0001"
        Dim strLoad As String = Nothing
        Dim sets As New List(Of String)
        Dim positional As New List(Of String)
        Dim i As Integer = 0
        ' Options may appear anywhere among the positional words, and each value option consumes
        ' the next argument; one given last with no value makes args(i) read past the end and
        ' throws. Repeated --db, --dept, --emp or --load keep the last value, while every --set is
        ' collected.
        While i < args.Length
            Select Case args(i)
                Case "--db" : i += 1 : strDb = args(i)
                Case "--dept" : i += 1 : strDept = args(i)
                Case "--emp" : i += 1 : strEmp = args(i)
                Case "--load" : i += 1 : strLoad = args(i)
                Case "--set" : i += 1 : sets.Add(args(i))
                Case "-h", "--help" : Console.WriteLine(Usage) : Return 0
                ' Every other word, including --then and unknown options, is kept in order, so the
                ' class name, method names, their arguments and the --then separators are sorted
                ' out after this loop.
                Case Else : positional.Add(args(i))
            End Select
            i += 1
        End While
        ' At least the class name and one method name are needed.
        If positional.Count < 2 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If

        ' The culture is set before any argument conversion, since ConvertArg parses numbers and
        ' dates with the current culture, and the login parameters are set after the database is
        ' open and before any object is created.
        SetCulture()
        OpenDatabase(strDb)
        SysServer.LG_SetParaStr(100, strDept)
        SysServer.LG_SetParaStr(101, strEmp)

        ' The class name is matched without regard to case against public top-level types; nested
        ' types have IsPublic false and are never found.
        Dim t As Type = FindType(positional(0))
        If t Is Nothing Then
            Console.Error.WriteLine("no class " & positional(0) & " in FennozaAWFinMain")
            Return 2
        End If
        ' The calls: METHOD [ARG]... [--then METHOD [ARG]...]...
        Dim calls As New List(Of List(Of String)) From {New List(Of String)}
        ' Words after the class name are split into calls at each --then. For example Calc 5
        ' --then Check gives [Calc, 5] and [Check]; a leading or doubled --then leaves an empty
        ' list, which the call loop skips.
        For Each strWord As String In positional.Skip(1)
            If strWord = "--then" Then calls.Add(New List(Of String)) Else calls.Last().Add(strWord)
        Next

        ' The object: none for Shared methods alone, else created and handed the service.
        Dim obj As Object = Nothing
        ' Static and FlattenHierarchy let inherited Shared methods be found as well as instance
        ' ones; the same flags are passed on to CallMethod.
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.FlattenHierarchy
        ' An object is created when --load or --set needs one, or when any named method has an
        ' instance overload. If every named method is Shared only, obj stays Nothing, and
        ' CallMethod then accepts static overloads alone.
        If strLoad IsNot Nothing OrElse sets.Count > 0 OrElse t.GetMethods(flags).Any(Function(m) Not m.IsStatic AndAlso calls.Any(Function(c) c.Count > 0 AndAlso String.Equals(m.Name, c(0), StringComparison.OrdinalIgnoreCase))) Then
            obj = CreateObject(t)
            objCurrent = obj
            If strLoad IsNot Nothing Then
                ' LoadFromDB is called by name through late binding with the ID converted by CInt,
                ' so a non-numeric ID throws; its return value is printed through CStr.
                Console.WriteLine("LoadFromDB(" & strLoad & "): " & CStr(t.InvokeMember("LoadFromDB", BindingFlags.InvokeMethod, Nothing, obj, {CInt(strLoad)})))
            End If
            For Each strSet As String In sets
                ' PROPERTY=VALUE, or PART.PROPERTY=VALUE for a property of a part (Obj_Acc.HBillID=3).
                Dim p As Integer = strSet.IndexOf("="c)
                Dim target As Object = obj
                Dim prop As PropertyInfo = Nothing
                ' Each dotted segment is looked up on the value of the previous one: for
                ' Obj_Acc.HBillID=3 the object's Obj_Acc value becomes the target and HBillID is
                ' then found on it. A segment whose preceding value is Nothing throws at GetType.
                For Each strName As String In strSet.Substring(0, p).Split("."c)
                    If prop IsNot Nothing Then target = prop.GetValue(target)
                    prop = target.GetType().GetProperty(strName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If prop Is Nothing Then
                        Console.Error.WriteLine("no property " & strName & " on " & target.GetType().Name)
                        Return 2
                    End If
                Next
                ' The value goes through ConvertArg with the property's type, so the same forms as
                ' for method arguments apply, including null, quoted strings and @CLASS:ID.
                prop.SetValue(target, ConvertArg(strSet.Substring(p + 1), prop.PropertyType))
            Next
        End If

        ' Calls run in command-line order on the same object, so each sees the state the earlier
        ' ones left; the first one returning a nonzero code ends the run, and no final
        ' ErrorMessage or object line is printed.
        For Each callWords As List(Of String) In calls
            If callWords.Count = 0 Then Continue For
            Dim lCode As Integer = CallMethod(t, obj, callWords(0), callWords.Skip(1).ToList(), flags)
            If lCode <> 0 Then Return lCode
        Next
        If obj IsNot Nothing Then
            ' The ErrorMessage the class itself declares, or the nearest base's.
            Dim err As PropertyInfo = Nothing
            ' Looking one type at a time with DeclaredOnly means a name declared at several levels
            ' yields the most derived one instead of an ambiguous match.
            Dim tDecl As Type = t
            While err Is Nothing AndAlso tDecl IsNot Nothing
                err = tDecl.GetProperty("ErrorMessage", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                tDecl = tDecl.BaseType
            End While
            If err IsNot Nothing Then Console.WriteLine("ErrorMessage: " & CStr(err.GetValue(obj)))
            ' Only public properties of plain types are printed, read after the last call.
            Console.WriteLine("object: " & ToJson(SimpleProperties(obj)))
        End If
        Return 0
    End Function

    ''' <summary>Calls one method: the overload by count of the arguments given, then by whether they convert.</summary>
    Function CallMethod(t As Type, obj As Object, strMethod As String, callArgs As List(Of String), flags As BindingFlags) As Integer
        ' Overloads are matched by name without regard to case, and with the caller's flags this
        ' includes inherited and Shared methods.
        Dim candidates As List(Of MethodInfo) = t.GetMethods(flags).
            Where(Function(m) String.Equals(m.Name, strMethod, StringComparison.OrdinalIgnoreCase)).ToList()
        Dim chosen As MethodInfo = Nothing
        Dim values As Object() = Nothing
        ' Overloads with fewer String parameters are tried first, because a String parameter
        ' accepts any word. With Find(Integer) and Find(String), the word 42 binds to the Integer
        ' overload and abc falls through to the String one. OrderBy keeps the GetMethods order
        ' among overloads with equal counts.
        For Each m As MethodInfo In candidates.OrderBy(Function(c) c.GetParameters().Count(Function(pp) UnderType(pp.ParameterType) Is GetType(String)))
            values = TryBind(m, callArgs)
            ' An instance overload that binds is still passed over when there is no object.
            If values IsNot Nothing AndAlso (obj IsNot Nothing OrElse m.IsStatic) Then
                chosen = m
                Exit For
            End If
        Next
        If chosen Is Nothing Then
            Console.Error.WriteLine("no public method " & strMethod & " on " & t.Name & " takes: " & String.Join(" ", callArgs))
            Return 2
        End If

        Dim result As Object
        Try
            ' Invoke writes ByRef results back into values, which is what lets the loop below
            ' print out parameters from that array.
            result = chosen.Invoke(If(chosen.IsStatic, Nothing, obj), values)
        Catch ex As TargetInvocationException
            Console.WriteLine("exception: " & ex.InnerException.ToString())
            Return 1
        End Try

        Console.WriteLine(chosen.Name & ":")
        ' Sub methods print only their name.
        If chosen.ReturnType IsNot GetType(Void) Then Console.WriteLine("result: " & ToJson(result))
        Dim pars As ParameterInfo() = chosen.GetParameters()
        ' ByRef parameters are printed after the call whatever their type. A by-value reference
        ' argument such as an @CLASS object is printed too, a DataTable serialised whole and
        ' others reduced to simple properties; strings, value types, collections and the service
        ' are not.
        For k As Integer = 0 To pars.Length - 1
            If pars(k).ParameterType.IsByRef Then
                Console.WriteLine("out " & pars(k).Name & ": " & ToJson(values(k)))
            ElseIf values(k) IsNot Nothing AndAlso Not values(k).GetType().IsValueType AndAlso Not TypeOf values(k) Is String AndAlso
                   Not TypeOf values(k) Is IEnumerable AndAlso Not TypeOf values(k) Is SysServer Then
                ' An object handed in (@CLASS...), as the call left it.
                Console.WriteLine("arg " & pars(k).Name & ": " & ToJson(If(TypeOf values(k) Is DataTable, values(k), SimpleProperties(values(k)))))
            End If
        Next
        Return 0
    End Function

    ''' <summary>A copy of the invariant culture that writes dates as yyyy-MM-dd HH:mm:ss.</summary>
    Sub SetCulture()
        ' InvariantCulture is read-only, so a clone is modified. Setting both the current thread
        ' and the default for new threads gives every thread the same patterns; ToJson uses its
        ' own date format string.
        Dim c As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        c.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
        c.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        Threading.Thread.CurrentThread.CurrentCulture = c
        CultureInfo.DefaultThreadCurrentCulture = c
    End Sub

    Sub OpenDatabase(strDb As String)
        ' Existence is tested before Open, so the schema script runs only for a file that was
        ' missing beforehand. schema.sql is read from the program's base directory, not the
        ' working directory.
        Dim bNew As Boolean = Not File.Exists(strDb)
        SysServer.Open(strDb)
        If bNew Then SysServer.ExecScript(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        ' The service object is made after the database is open and, for a new file, after the
        ' schema script has run.
        objService = New SysServer()
    End Sub

    Function FindType(strName As String) As Type
        ' Returns the first public type whose simple name matches, ignoring case, or Nothing;
        ' namespaces are not considered, so two public types of the same name in different
        ' namespaces resolve to whichever GetTypes lists first.
        Return asmLibrary.GetTypes().FirstOrDefault(Function(x) x.IsPublic AndAlso String.Equals(x.Name, strName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Created as the server does: the constructor that takes the service, or New then SetService.</summary>
    Function CreateObject(t As Type) As Object
        ' A constructor taking exactly one SysServer is preferred.
        Dim ctor As ConstructorInfo = t.GetConstructor({GetType(SysServer)})
        If ctor IsNot Nothing Then Return ctor.Invoke({objService})
        ' Without that constructor the type needs a public parameterless one, or Activator throws.
        ' SetService is then looked up by exact name with one SysServer parameter, ByRef allowed
        ' through UnderType; if there is none the object is returned without a service.
        Dim obj As Object = Activator.CreateInstance(t)
        Dim setService As MethodInfo = t.GetMethods().FirstOrDefault(Function(m) m.Name = "SetService" AndAlso
            m.GetParameters().Length = 1 AndAlso UnderType(m.GetParameters()(0).ParameterType) Is GetType(SysServer))
        If setService IsNot Nothing Then setService.Invoke(obj, {objService})
        Return obj
    End Function

    Function UnderType(t As Type) As Type
        ' Strips ByRef, so a ByRef Integer parameter is compared and converted as Integer.
        Return If(t.IsByRef, t.GetElementType(), t)
    End Function

    ''' <summary>The argument values for m, or Nothing when the arguments do not fit it.</summary>
    Function TryBind(m As MethodInfo, callArgs As List(Of String)) As Object()
        ' Words are consumed through k separately from the parameter index j, because a SysServer
        ' parameter takes none. For M(svc As SysServer, id As Integer, Optional flag As Boolean =
        ' False) with the single word 7, the values are objService, 7 and False.
        Dim pars As ParameterInfo() = m.GetParameters()
        Dim values(pars.Length - 1) As Object
        Dim k As Integer = 0
        For j As Integer = 0 To pars.Length - 1
            Dim pt As Type = UnderType(pars(j).ParameterType)
            If pt Is GetType(SysServer) Then
                values(j) = objService
            ElseIf k < callArgs.Count Then
                Try
                    ' Any conversion failure rejects this overload instead of ending the run, so
                    ' CallMethod moves on to the next candidate.
                    values(j) = ConvertArg(callArgs(k), pt)
                Catch
                    Return Nothing
                End Try
                k += 1
            ElseIf pars(j).IsOptional Then
                values(j) = pars(j).DefaultValue
            ElseIf pars(j).ParameterType.IsByRef Then
                ' An omitted ByRef argument starts as the type's default, or a new object (an empty DataTable).
                values(j) = If(pt.IsValueType OrElse (pt.IsClass AndAlso pt IsNot GetType(Object) AndAlso pt.GetConstructor(Type.EmptyTypes) IsNot Nothing), Activator.CreateInstance(pt), Nothing)
            Else
                Return Nothing
            End If
        Next
        ' Leftover words mean too many arguments for this overload.
        If k < callArgs.Count Then Return Nothing
        Return values
    End Function

    Function ConvertArg(strArg As String, t As Type) As Object
        ' The word null gives Nothing for any parameter type, arrays and lists included, and is
        ' checked before everything else.
        If strArg = "null" Then Return Nothing
        ' 'a,b' in single quotes: one String, converted to no other type.
        If strArg.Length >= 2 AndAlso strArg.StartsWith("'") AndAlso strArg.EndsWith("'") Then
            If t Is GetType(String) OrElse t Is GetType(Object) Then Return strArg.Substring(1, strArg.Length - 2)
            Throw New ArgumentException(strArg)
        End If
        ' Resolved before any type check and returned without conversion. An unknown property name
        ' makes GetProperty return Nothing and the GetValue call throw, which inside TryBind
        ' rejects the overload.
        If strArg.StartsWith("@.") AndAlso objCurrent IsNot Nothing Then
            Return objCurrent.GetType().GetProperty(strArg.Substring(2), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).GetValue(objCurrent)
        End If
        If t.IsArray Then
            ' An empty word gives an empty array; otherwise each comma-separated item is converted
            ' on its own with the element type, so 1,2,3 for an Integer() gives three elements.
            Dim items As String() = If(strArg = "", New String() {}, strArg.Split(","c))
            Dim arr As Array = Array.CreateInstance(t.GetElementType(), items.Length)
            For n As Integer = 0 To items.Length - 1
                arr.SetValue(ConvertArg(items(n), t.GetElementType()), n)
            Next
            Return arr
        End If
        ' Only List(Of T) itself is handled here; other generic collections fall through to the
        ' ArgumentException at the end.
        If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of)) Then
            Dim list As IList = CType(Activator.CreateInstance(t), IList)
            If strArg <> "" Then
                For Each item As String In strArg.Split(","c)
                    list.Add(ConvertArg(item, t.GetGenericArguments()(0)))
                Next
            End If
            Return list
        End If
        ' For a String parameter an @ word is kept as plain text.
        If strArg.StartsWith("@") AndAlso Not t Is GetType(String) Then
            ' @FinBankCash:12 splits into the class name and the ID 12; @FinBankCash alone gives a
            ' new object with no load.
            Dim parts As String() = strArg.Substring(1).Split(":"c)
            Dim ot As Type = FindType(parts(0))
            ' @DataTable (or another framework class named as the parameter's type): a new one.
            If ot Is Nothing AndAlso parts.Length = 1 AndAlso String.Equals(t.Name, parts(0), StringComparison.OrdinalIgnoreCase) AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing Then Return Activator.CreateInstance(t)
            ' The named class has to be assignable to the parameter type.
            If ot Is Nothing OrElse Not t.IsAssignableFrom(ot) Then Throw New ArgumentException(strArg)
            Dim obj As Object = CreateObject(ot)
            ' The object is created with the service like the main one, and the LoadFromDB result
            ' is ignored.
            If parts.Length > 1 Then ot.InvokeMember("LoadFromDB", BindingFlags.InvokeMethod, Nothing, obj, {CInt(parts(1))})
            Return obj
        End If
        If t Is GetType(Object) OrElse t Is GetType(String) Then Return strArg
        ' Enum.Parse ignores case and accepts member names or numeric text.
        If t.IsEnum Then Return [Enum].Parse(t, strArg, True)
        ' 1 and 0 are accepted for Boolean; any other word falls through to ChangeType, which
        ' reads True or False.
        If t Is GetType(Boolean) Then
            If strArg = "1" Then Return True
            If strArg = "0" Then Return False
        End If
        If t.IsPrimitive OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) Then
            ' Uses the culture set by SetCulture, so a decimal point is a dot whatever the
            ' machine's regional settings.
            Return Convert.ChangeType(strArg, t, CultureInfo.CurrentCulture)
        End If
        ' Other types, such as classes named without @, reject the overload.
        Throw New ArgumentException(strArg)
    End Function

    ''' <summary>The object's public properties of plain types, for printing.</summary>
    Function SimpleProperties(obj As Object) As Dictionary(Of String, Object)
        ' Collects public instance properties of primitive, enum, String, Decimal and Date types.
        Dim result As New Dictionary(Of String, Object)
        For Each p As PropertyInfo In obj.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            Dim pt As Type = p.PropertyType
            If p.GetIndexParameters().Length > 0 OrElse Not (pt.IsPrimitive OrElse pt.IsEnum OrElse pt Is GetType(String) OrElse pt Is GetType(Decimal) OrElse pt Is GetType(Date)) Then Continue For
            ' A name returned twice, as when a derived class hides a base property, keeps the
            ' first value read.
            If result.ContainsKey(p.Name) Then Continue For
            ' A getter that throws leaves that property out.
            Try
                result(p.Name) = p.GetValue(obj)
            Catch
            End Try
        Next
        Return result
    End Function

    Function ToJson(value As Object) As String
        ' A collection with only Count and a default Item(Integer) is printed as a list.
        If value IsNot Nothing AndAlso Not TypeOf value Is IEnumerable Then
            Dim count As PropertyInfo = value.GetType().GetProperty("Count")
            Dim item As PropertyInfo = value.GetType().GetProperty("Item", {GetType(Integer)})
            If count IsNot Nothing AndAlso item IsNot Nothing Then
                Dim coll As Object = value
                value = Enumerable.Range(0, CInt(count.GetValue(coll))).Select(Function(n) item.GetValue(coll, {n})).ToList()
            End If
        End If
        ' Reference loops are skipped instead of failing, and an error while serialising one
        ' member is marked handled, so the rest of the output is still written.
        Dim settings As New JsonSerializerSettings With {
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            .DateFormatString = "yyyy-MM-dd HH:mm:ss",
            .Error = Sub(s, e) e.ErrorContext.Handled = True
        }
        Return JsonConvert.SerializeObject(value, settings)
    End Function

End Module

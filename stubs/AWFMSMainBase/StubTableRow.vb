' Helper of the stand-ins in stubs/ (no maker's class): the common body of the stand-in row classes
' of AWFMSMainBase. A stand-in declares its columns as public properties; this base loads, inserts,
' updates and deletes its one table row by key with parameterised SQL, and follows the status
' roles of SysConst: new inserts, loaded saves only when a column changed, changed updates.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports AWSysBase

Namespace AWFMSMainBase

    Public MustInherit Class StubTableRow
        Inherits SysBaseCargo

        Private ReadOnly strTable As String
        Private ReadOnly strKey As String
        Private lStatus As SysConst.SysObjStatusConstants
        Private strErrorMsg As String = ""
        Private dicLoaded As Dictionary(Of String, Object)

        Protected Sub New(strTableName As String, strKeyName As String)
            strTable = strTableName
            strKey = strKeyName
            ClearData()
        End Sub

        Public Function SetService(objSvc As SysServer) As Boolean
            If objSvc Is Nothing OrElse Not objSvc.DB_IsConnect Then Return False
            G_objService = objSvc
            Return True
        End Function

        ''' <summary>A loaded row whose columns were changed since reads as changed.</summary>
        Public Property ObjStatus As SysConst.SysObjStatusConstants
            Get
                If lStatus = SysConst.SysObjStatusConstants.SysObjFullLoad AndAlso dicLoaded IsNot Nothing AndAlso
                    Columns().Any(Function(p) Not Object.Equals(dicLoaded(p.Name), p.GetValue(Me))) Then Return SysConst.SysObjStatusConstants.SysObjUpdate
                Return lStatus
            End Get
            Set(value As SysConst.SysObjStatusConstants)
                lStatus = value
            End Set
        End Property

        Public Property ErrorMessage As String
            Get
                Return strErrorMsg
            End Get
            Set(value As String)
                strErrorMsg = value
            End Set
        End Property

        ''' <summary>The column properties: those the stand-in classes declare, not the library's subclasses.</summary>
        Private Function Columns() As List(Of PropertyInfo)
            Dim result As New List(Of PropertyInfo)
            Dim t As Type = Me.GetType()
            While t IsNot GetType(StubTableRow)
                If t.Assembly Is GetType(StubTableRow).Assembly Then
                    For Each p As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                        If p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then result.Add(p)
                    Next
                End If
                t = t.BaseType
            End While
            Return result
        End Function

        Private Function KeyValue() As Integer
            Return CInt(Columns().First(Function(p) p.Name = strKey).GetValue(Me))
        End Function

        Public Overridable Sub ClearData(Optional bCopy As Boolean = False)
            For Each p As PropertyInfo In Columns()
                Dim attr As DefaultValueAttribute = p.GetCustomAttribute(Of DefaultValueAttribute)()
                p.SetValue(Me, If(attr IsNot Nothing, Convert.ChangeType(attr.Value, p.PropertyType, CultureInfo.InvariantCulture), DefaultOf(p.PropertyType, p.Name = strKey)))
            Next
            dicLoaded = Nothing
            lStatus = SysConst.SysObjStatusConstants.SysObjNew
        End Sub

        Private Shared Function DefaultOf(t As Type, bKey As Boolean) As Object
            If t Is GetType(String) Then Return ""
            If t Is GetType(Date) Then Return New Date(1900, 1, 1)
            If bKey Then Return -1
            Return Convert.ChangeType(0, t, CultureInfo.InvariantCulture)
        End Function

        Public Overridable Function LoadFromDB(Optional lKey As Integer = -1) As Boolean
            If lKey < 0 Then lKey = KeyValue()
            If lKey < 0 Then Return False
            Return LoadWhere(strKey & "=@p0", {lKey})
        End Function

        ''' <summary>Loads the first row that meets the condition (parameters @p0, @p1, ...).</summary>
        Protected Function LoadWhere(strWhere As String, values As Object()) As Boolean
            Dim tab As DataTable = SysServer.QueryTable("select * from " & strTable & " where " & strWhere & " order by " & strKey, values)
            If tab.Rows.Count = 0 Then
                ClearData()
                Return False
            End If
            FillFromRow(G_objService, tab.Rows(0))
            Return True
        End Function

        ''' <summary>Takes the columns of a row read elsewhere; the object counts as loaded.</summary>
        Friend Sub FillFromRow(objSvc As SysServer, row As DataRow)
            If G_objService Is Nothing Then G_objService = objSvc
            For Each p As PropertyInfo In Columns()
                If row.Table.Columns.Contains(p.Name) Then p.SetValue(Me, FromDB(row(p.Name), p.PropertyType))
            Next
            Snapshot()
            lStatus = SysConst.SysObjStatusConstants.SysObjFullLoad
        End Sub

        Private Function FromDB(v As Object, t As Type) As Object
            If t Is GetType(String) Then Return G_objService.SB_MyTrim(v)
            If t Is GetType(Date) Then Return G_objService.DB_MyDate(v)
            If t Is GetType(Boolean) Then Return G_objService.SB_MyVal(v) <> 0
            Return Convert.ChangeType(G_objService.SB_MyVal(v), t, CultureInfo.InvariantCulture)
        End Function

        Private Sub Snapshot()
            dicLoaded = Columns().ToDictionary(Function(p) p.Name, Function(p) p.GetValue(Me))
        End Sub

        Public Overridable Function SaveToDB() As Boolean
            Try
                Dim cols As List(Of PropertyInfo) = Columns().Where(Function(p) p.Name <> strKey).ToList()
                Dim values As Object() = cols.Select(Function(p) p.GetValue(Me)).ToArray()
                Select Case lStatus
                    Case SysConst.SysObjStatusConstants.SysObjNew
                        Dim strSQL As String = "insert into " & strTable & " (" & String.Join(",", cols.Select(Function(p) p.Name)) &
                            ") values (" & String.Join(",", cols.Select(Function(p, i) "@p" & i)) & ")"
                        Dim lNewKey As Integer = SysServer.ExecInsert(strSQL, values)
                        Columns().First(Function(p) p.Name = strKey).SetValue(Me, lNewKey)
                    Case SysConst.SysObjStatusConstants.SysObjFullLoad, SysConst.SysObjStatusConstants.SysObjUpdate
                        If lStatus = SysConst.SysObjStatusConstants.SysObjFullLoad AndAlso dicLoaded IsNot Nothing AndAlso
                            cols.All(Function(p) Object.Equals(dicLoaded(p.Name), p.GetValue(Me))) Then Return True
                        Dim strSQL As String = "update " & strTable & " set " & String.Join(",", cols.Select(Function(p, i) p.Name & "=@p" & i)) &
                            " where " & strKey & "=@p" & cols.Count
                        SysServer.ExecNonQuery(strSQL, values.Concat({CObj(KeyValue())}).ToArray())
                    Case Else
                        strErrorMsg = "当前对象状态错误!"
                        Return False
                End Select
                Snapshot()
                lStatus = SysConst.SysObjStatusConstants.SysObjFullLoad
                Return True
            Catch ex As Exception
                strErrorMsg = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The INSERT of the current values as SQL text, key left out, for the callers that batch
        ''' several rows into one statement list: text quoted, dates yyyy-MM-dd HH:mm:ss, numbers invariant.
        ''' </summary>
        Public Function GetInsertSQL() As String
            Dim cols As List(Of PropertyInfo) = Columns().Where(Function(p) p.Name <> strKey).ToList()
            Return "insert into " & strTable & " (" & String.Join(",", cols.Select(Function(p) p.Name)) & ") values (" &
                String.Join(",", cols.Select(Function(p) SqlLiteral(p.GetValue(Me)))) & ")"
        End Function

        Private Shared Function SqlLiteral(v As Object) As String
            If v Is Nothing Then Return "null"
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Public Overridable Function Delete(Optional lKey As Integer = -1) As Boolean
            If lKey < 0 Then lKey = KeyValue()
            If lKey < 0 Then
                strErrorMsg = "请输入编号!"
                Return False
            End If
            SysServer.ExecNonQuery("delete from " & strTable & " where " & strKey & "=@p0", {lKey})
            ClearData()
            Return True
        End Function

    End Class

End Namespace

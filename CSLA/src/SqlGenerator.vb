' Builds SQL Server statement text for an object by reflection over its instance fields. Each
' public builder first resolves the table name from a DBTable attribute through
' GetQualifiedTableName and throws when none is found. It then walks the class chain from the most
' derived type up to, but not including, Object, taking only the fields declared at each level
' that carry DBField attributes. DBPrimaryKey and DBRequired are matched as kinds of DBField.
' Column names come from the attribute's Name, and values are rendered by GetValueSQL, which picks
' a SQLFormatter method by the field's declared type; GetColumnTypeSQL mirrors that choice for
' column types.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports CSLA.Data

Public Class SqlGenerator

#Region "Private Methods"

    ''' <summary>
    ''' Returns True when CheckAgainst is TypeToCheck itself or one of its bases. The loop stops at
    ''' the type whose BaseType is Nothing, so Object itself is never matched. For an enum E the
    ''' walk checks E, then System.Enum, and returns True there.
    ''' </summary>
    Private Shared Function TypeInheritsFrom(ByVal TypeToCheck As Type, ByVal CheckAgainst As Type) As Boolean

        Dim objType As Type = TypeToCheck

        Do While Not objType.BaseType Is Nothing
            If objType Is CheckAgainst Then
                Return True
            End If

            objType = objType.BaseType
        Loop

        Return False

    End Function
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The first DBTable found wins, starting with the most derived class. A class's DBTable
    ''' attribute is only consulted while iterating that class's own declared instance fields, so a
    ''' class that declares no such fields is skipped even if it carries DBTable.
    ''' </summary>
    Public Shared Function GetQualifiedTableName(ByVal obj As Object) As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBTable

        objType = obj.GetType()

        Do
            For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If fld.DeclaringType Is objType Then
                    For Each fldAttr In objType.GetCustomAttributes(GetType(DBTable), False)
                        fldDBAttr = CType(fldAttr, DBTable)

                        ' The table name "Property" is a marker: the real name is then read at run
                        ' time from the object's property called DBTable. For example, TableOwner
                        ' "dbo" with DBTable returning "Orders" gives "dbo.Orders".
                        If fldDBAttr.TableName = "Property" Then
                            'We need to set a property on the object to supply the table name.
                            'Find the property
                            Dim prop As PropertyInfo
                            For Each prop In objType.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                                If prop.Name = "DBTable" Then
                                    Return CStr(IIf(fldDBAttr.TableOwner = "", "", fldDBAttr.TableOwner & ".")) & prop.GetValue(obj, Nothing).ToString()
                                End If
                            Next
                        Else
                            ' An empty TableOwner adds no prefix. TableName "Customer" gives
                            ' "Customer" with owner "" and "dbo.Customer" with owner "dbo".
                            Return CStr(IIf(fldDBAttr.TableOwner = "", "", fldDBAttr.TableOwner & ".")) & fldDBAttr.TableName
                        End If

                    Next
                End If
            Next

            ' When no DBTable is found, the function ends without a Return and yields Nothing.
            ' VB's = treats Nothing as equal to "", so the callers' empty-name check catches this
            ' case.
            objType = objType.BaseType
        Loop Until objType Is GetType(Object)

    End Function

    ''' <summary>
    ''' Builds the column list and the value list side by side in one pass, so the nth column pairs
    ''' with the nth value; one blnFirst flag controls the comma for both. For fields ID and Name on
    ''' table T the shape is "insert into T (ID, Name) values (&lt;ID&gt;, &lt;Name&gt;);", with
    ''' each value as GetValueSQL renders it.
    ''' </summary>
    Public Shared Function GetInsertSQL(ByVal obj As Object) As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim strSQL As String
        Dim strValues As String
        Dim strTableName As String
        Dim blnFirst As Boolean

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            blnFirst = True

            strSQL = "insert into " & strTableName & " ("
            strValues = ") values ("

            objType = obj.GetType()

            Do
                For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                    If fld.DeclaringType Is objType Then
                        ' DBPrimaryKey fields are matched by this DBField filter too, so key
                        ' columns are inserted like any other column.
                        For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), False)
                            fldDBAttr = CType(fldAttr, DBField)
                            If Not blnFirst Then
                                strSQL &= ", "
                            End If
                            strSQL &= fldDBAttr.Name

                            If Not blnFirst Then
                                strValues &= ", "
                            End If
                            strValues &= GetValueSQL(fld, obj)

                            If blnFirst Then blnFirst = False

                        Next
                    End If
                Next
                objType = objType.BaseType
            Loop Until objType Is GetType(Object)
            ' strValues begins with ") values (", so appending it closes the column list before
            ' the values open.
            strSQL &= strValues & ");"
            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' One column per DBField, typed from the field's type; DBRequired and DBPrimaryKey columns
    ''' are not null, and the DBPrimaryKey columns make the primary key.
    ''' </summary>
    Public Shared Function GetCreateTableSQL(ByVal obj As Object) As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim strSQL As String
        Dim strKeys As String = ""
        Dim strTableName As String
        Dim blnFirst As Boolean = True

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            strSQL = "create table " & strTableName & " ("

            objType = obj.GetType()

            Do
                For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                    If fld.DeclaringType Is objType Then
                        For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), False)
                            fldDBAttr = CType(fldAttr, DBField)
                            If Not blnFirst Then strSQL &= ", "
                            ' Every DBField becomes "name type", with the type from
                            ' GetColumnTypeSQL. For example, an Integer key ID and a String Name
                            ' give "ID int not null, Name nvarchar(255)".
                            strSQL &= fldDBAttr.Name & " " & GetColumnTypeSQL(fld)

                            ' These TypeOf tests can only succeed because DBRequired and
                            ' DBPrimaryKey come back from the DBField filter above, that is, they
                            ' are kinds of DBField.
                            If TypeOf fldAttr Is DBRequired Or TypeOf fldAttr Is DBPrimaryKey Then strSQL &= " not null"

                            If TypeOf fldAttr Is DBPrimaryKey Then
                                ' Key columns collect in field-walk order into one composite key.
                                ' Keys A then B give ", primary key (A, B)" before the closing
                                ' parenthesis.
                                If strKeys <> "" Then strKeys &= ", "
                                strKeys &= fldDBAttr.Name
                            End If

                            If blnFirst Then blnFirst = False

                        Next
                    End If
                Next
                objType = objType.BaseType
            Loop Until objType Is GetType(Object)
            If strKeys <> "" Then strSQL &= ", primary key (" & strKeys & ")"
            strSQL &= ");"
            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' WhereSQL is inserted verbatim inside parentheses and is not formatted here. For example,
    ''' columns ID and Name on T with WhereSQL "ID = 7" give "select ID, Name from T where (ID =
    ''' 7);". An empty WhereSQL selects every row.
    ''' </summary>
    Public Shared Function GetSelectSQL(ByVal obj As Object, Optional ByVal WhereSQL As String = "") As String
        Dim strSQL As String
        Dim strTableName As String

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            strSQL = "select " & GetColumnList(obj) & " from " & strTableName

            If WhereSQL <> "" Then
                strSQL &= " where (" & WhereSQL & ")"
            End If

            strSQL &= ";"

            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' Works like GetSelectSQL with one extra leading column: SQL Server's BINARY_CHECKSUM over the
    ''' full column list, named BinaryChecksum, so a reader can find it by that name ahead of the
    ''' regular columns.
    ''' </summary>
    Public Shared Function GetSelectSQLWithChecksum(ByVal obj As Object, Optional ByVal WhereSQL As String = "") As String
        Dim strSQL As String
        Dim strTableName As String

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            strSQL = "select " & "BINARY_CHECKSUM(" & GetColumnList(obj) & ") as BinaryChecksum, " & GetColumnList(obj) & " from " & strTableName

            If WhereSQL <> "" Then
                strSQL &= " where (" & WhereSQL & ")"
            End If

            strSQL &= ";"

            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' Returns only the BinaryChecksum column, computed over the same column list as
    ''' GetSelectSQLWithChecksum, so a checksum can be compared without reading the row's data.
    ''' </summary>
    Public Shared Function GetChecksumSQL(ByVal obj As Object, Optional ByVal WhereSQL As String = "") As String
        Dim strSQL As String
        Dim strTableName As String

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            strSQL = "select " & "BINARY_CHECKSUM(" & GetColumnList(obj) & ") as BinaryChecksum" & " from " & strTableName

            If WhereSQL <> "" Then
                strSQL &= " where (" & WhereSQL & ")"
            End If

            strSQL &= ";"

            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' Every DBField, primary keys included, is written into the SET list. Each DBPrimaryKey field
    ''' also adds a condition on its current value to the WHERE clause, so a key is both the row
    ''' selector and rewritten to itself. Keys ID and Part give "... where (ID = &lt;v&gt;) and
    ''' (Part = &lt;v&gt;);".
    ''' </summary>
    Public Shared Function GetUpdateSQL(ByVal obj As Object) As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim fldDBPK As DBPrimaryKey
        Dim strSQL As String
        Dim strWHERE As String
        Dim strTableName As String
        Dim blnFirst As Boolean = True
        Dim blnFirstWhere As Boolean = True

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else

            strSQL = "update " & strTableName & " set "


            objType = obj.GetType()

            Do
                For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                    If fld.DeclaringType Is objType Then
                        For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), False)
                            fldDBAttr = CType(fldAttr, DBField)
                            If Not blnFirst Then strSQL &= ", "
                            strSQL &= fldDBAttr.Name & " = "

                            strSQL &= GetValueSQL(fld, obj)

                            If blnFirst Then blnFirst = False

                            If TypeOf fldAttr Is DBPrimaryKey Then
                                fldDBPK = CType(fldAttr, DBPrimaryKey)
                                ' strWHERE starts as Nothing; VB's &= treats that as an empty
                                ' string, so the first condition needs no initial value.
                                strWHERE &= IIf(blnFirstWhere, " where (", " and (").ToString
                                strWHERE &= fldDBPK.Name & " = "
                                strWHERE &= GetValueSQL(fld, obj)
                                strWHERE &= ")"

                                If blnFirstWhere Then blnFirstWhere = False
                            End If

                        Next
                    End If
                Next
                objType = objType.BaseType
            Loop Until objType Is GetType(Object)
            ' Refuses to build an update without a key, since the statement would otherwise have
            ' no WHERE and would match every row.
            If strWHERE = "" Then Throw New Exception("Attribute <DBPrimaryKey> has not been set")
            strSQL &= strWHERE & ";"
        End If
        Return strSQL
    End Function

    ''' <summary>
    ''' A non-empty WhereSQL replaces the key lookup entirely and is used verbatim. Otherwise the
    ''' clause is built from the DBPrimaryKey fields alone, joined with "and", and the method throws
    ''' when the object has none.
    ''' </summary>
    Public Shared Function GetDeleteSQL(ByVal obj As Object, Optional ByVal WhereSQL As String = "") As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBPrimaryKey
        Dim strSQL As String
        Dim strWhere As String
        Dim strTableName As String
        Dim blnFirst As Boolean = True

        strTableName = GetQualifiedTableName(obj)

        If strTableName = "" Then
            Throw New Exception("Attribute <DBTable> has not been set")
        Else
            strSQL = "delete from " & strTableName

            If WhereSQL <> "" Then
                strWhere = " where (" & WhereSQL & ")"
            Else
                'We did not pass a WhereSQL string, so use primary keys to establish which record to delete.

                objType = obj.GetType()

                Do
                    For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                        If fld.DeclaringType Is objType Then
                            ' Only DBPrimaryKey attributes are searched here, so ordinary DBField
                            ' columns never enter the delete condition.
                            For Each fldAttr In fld.GetCustomAttributes(GetType(DBPrimaryKey), False)
                                fldDBAttr = CType(fldAttr, DBPrimaryKey)
                                strWhere &= IIf(blnFirst, " where (", " and (").ToString
                                strWhere &= fldDBAttr.Name & " = "
                                strWhere &= GetValueSQL(fld, obj)
                                strWhere &= ")"

                                If blnFirst Then blnFirst = False
                            Next
                        End If
                    Next
                    objType = objType.BaseType
                Loop Until objType Is GetType(Object)
                If strWhere = "" Then Throw New Exception("Attribute <DBPrimaryKey> has not been set")
            End If
            strSQL &= strWhere & ";"
            Return strSQL
        End If
    End Function

    ''' <summary>
    ''' Returns the comma-separated rendered values of every DBField field in walk order, the value
    ''' half of GetInsertSQL on its own. It returns Nothing when the object has no DBField fields,
    ''' since strSQL is never assigned in that case.
    ''' </summary>
    Private Shared Function GetValueList(ByVal obj As Object) As String

        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim strSQL As String
        Dim blnFirst As Boolean = True

        objType = obj.GetType()

        Do
            For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If fld.DeclaringType Is objType Then
                    For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), False)
                        fldDBAttr = CType(fldAttr, DBField)
                        If Not blnFirst Then strSQL &= ", "
                        strSQL &= GetValueSQL(fld, obj)

                        If blnFirst Then blnFirst = False

                    Next
                End If
            Next
            objType = objType.BaseType
        Loop Until objType Is GetType(Object)

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns the comma-separated DBField names in walk order, for example "ID, Name", and Nothing
    ''' when there are none. The select and checksum builders use it both as the BINARY_CHECKSUM
    ''' argument and as the column list.
    ''' </summary>
    Private Shared Function GetColumnList(ByVal obj As Object) As String
        'implementation is very similar to GetValueList
        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim strSQL As String
        Dim blnFirst As Boolean = True

        objType = obj.GetType()

        Do
            For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If fld.DeclaringType Is objType Then
                    For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), False)
                        fldDBAttr = CType(fldAttr, DBField)
                        If Not blnFirst Then strSQL &= ", "
                        strSQL &= fldDBAttr.Name

                        If blnFirst Then blnFirst = False

                    Next
                End If
            Next
            objType = objType.BaseType
        Loop Until objType Is GetType(Object)

        Return strSQL

    End Function

    ''' <summary>
    ''' The SQL Server column type for a field, told apart in the same order as GetValueSQL.
    ''' </summary>
    Private Shared Function GetColumnTypeSQL(ByVal fld As FieldInfo) As String

        If fld.FieldType Is GetType(System.String) Then
            Return "nvarchar(255)"
        ElseIf fld.FieldType Is GetType(System.Guid) Then
            Return "uniqueidentifier"
        ElseIf fld.FieldType Is GetType(SmartDate) Then
            Return "datetime"
        ElseIf fld.FieldType Is GetType(System.Int64) Then
            Return "bigint"
        ElseIf fld.FieldType Is GetType(System.Int32) Then
            Return "int"
        ElseIf fld.FieldType Is GetType(System.Int16) Then
            Return "smallint"
        ElseIf fld.FieldType Is GetType(System.Decimal) Then
            ' decimal(19, 4) holds up to 15 digits before the point and 4 after it.
            Return "decimal(19, 4)"
        ElseIf fld.FieldType Is GetType(System.Double) Then
            Return "float"
        ElseIf fld.FieldType Is GetType(System.Single) Then
            Return "real"
        ElseIf fld.FieldType Is GetType(System.Boolean) Then
            Return "bit"
        ElseIf TypeInheritsFrom(fld.FieldType, GetType([Enum])) Then
            Return "int"
        Else
            ' Any other type falls back to nvarchar(255), matching GetValueSQL's Convert.ToString
            ' fallback.
            Return "nvarchar(255)"
        End If

    End Function

    ''' <summary>
    ''' Friend so that SqlObjectManager can render key values for its WHERE clause. Reads the
    ''' field's current value and picks a SQLFormatter method by exact declared type, tested in the
    ''' same order as GetColumnTypeSQL. Int64, Int16, Decimal, Double and Single values go through
    ''' their string form and are parsed back before formatting.
    ''' </summary>
    Friend Shared Function GetValueSQL(ByVal fld As FieldInfo, ByVal obj As Object) As String

        Dim value As Object
        Dim strSQL As String

        value = fld.GetValue(obj)
        strSQL = ""

        If fld.FieldType Is GetType(System.String) Then
            strSQL &= SQLFormatter.FmtString(Convert.ToString(value), False)

        ElseIf fld.FieldType Is GetType(System.Guid) Then
            strSQL &= SQLFormatter.FmtGUID(CType(value, System.Guid), False)

        ElseIf fld.FieldType Is GetType(SmartDate) Then
            strSQL &= SQLFormatter.FmtSmartDate(CType(value, SmartDate), False)

        ElseIf fld.FieldType Is GetType(System.Int64) Then
            strSQL &= SQLFormatter.FmtInt64(System.Int64.Parse(value.ToString), False)

        ElseIf fld.FieldType Is GetType(System.Int32) Then
            strSQL &= SQLFormatter.FmtInt32(CInt(value), False)

        ElseIf fld.FieldType Is GetType(System.Int16) Then
            strSQL &= SQLFormatter.FmtInt16(System.Int16.Parse(value.ToString), False)

        ElseIf fld.FieldType Is GetType(System.Decimal) Then
            strSQL &= SQLFormatter.FmtDecimal(CDec(value.ToString), False)

        ElseIf fld.FieldType Is GetType(System.Double) Then
            strSQL &= SQLFormatter.FmtDouble(CDbl(value.ToString), False)

        ElseIf fld.FieldType Is GetType(System.Single) Then
            strSQL &= SQLFormatter.FmtFloat(CSng(value.ToString), False)

        ElseIf fld.FieldType Is GetType(System.Boolean) Then
            strSQL &= SQLFormatter.FmtBoolean(CBool(value), False)

        ElseIf TypeInheritsFrom(fld.FieldType, GetType([Enum])) Then
            ' An enum field is passed to FmtInt32 as its numeric value; for example, a member
            ' declared as 3 is written as FmtInt32(3).
            strSQL &= SQLFormatter.FmtInt32(CInt(value), False)

        Else
            strSQL &= SQLFormatter.FmtString(Convert.ToString(value), False)
        End If

        Return strSQL

    End Function

#End Region

End Class

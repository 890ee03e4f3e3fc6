' Saves, loads and creates tables for attribute-mapped objects over one SqlConnection supplied at
' construction. Inserts and table creation take their statement text from SqlGenerator and run it
' with ExecuteNonQuery. RetrieveObject first requires at least one DBPrimaryKey field and a
' non-default value in every such field. It then selects the matching row into a DataSet and
' copies it into the object's fields through SetClassMembers, which reads them with the same type
' cases SqlGenerator uses to write them.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Reflection
Imports CSLA.Data

Public Class SqlObjectManager

#Region " Data Members "

    Private conn As SqlConnection

#End Region

    ''' <summary>
    ''' Works on the given connection, which the caller opens and closes.
    ''' </summary>
    Public Sub New(ByVal Connection As SqlConnection)
        conn = Connection
    End Sub

#Region "Object State Management"
    ''' <summary>
    ''' Runs the statement from SqlGenerator.GetInsertSQL on the constructor's connection. A missing
    ''' DBTable raises the generator's exception before anything reaches SQL Server.
    ''' </summary>
    Public Sub AddToRepository(ByVal obj As Object)

        Dim insertCommand As New SqlCommand

        insertCommand.CommandText = SqlGenerator.GetInsertSQL(obj)
        insertCommand.Connection = conn

        insertCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' The fields marked DBPrimaryKey on the object's class and its base classes.
    ''' </summary>
    Private Shared Function GetPrimaryKeyFields(ByVal obj As Object) As ArrayList
        Dim Fields As New ArrayList
        Dim objType As Type = obj.GetType()
        Do
            ' DeclaredOnly combined with the BaseType walk visits each field once, at the class
            ' that declares it, in the same most-derived-first order SqlGenerator uses.
            For Each fld As FieldInfo In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                If fld.IsDefined(GetType(DBPrimaryKey), False) Then Fields.Add(fld)
            Next
            objType = objType.BaseType
        Loop Until objType Is GetType(Object)
        Return Fields
    End Function

    Private Function DoesObjectHaveAPrimaryKeyAttribute(ByVal obj As Object) As Boolean
        ' Kept separate from AreAllPrimaryKeyAttributesSet so that RetrieveObject can give a
        ' distinct error for a class with no key at all.
        Return GetPrimaryKeyFields(obj).Count > 0
    End Function

    ''' <summary>
    ''' A key is set when its value is not its type's default (Nothing, 0, Guid.Empty, ...).
    ''' </summary>
    Private Function AreAllPrimaryKeyAttributesSet(ByVal obj As Object) As Boolean
        For Each fld As FieldInfo In GetPrimaryKeyFields(obj)
            Dim Value As Object = fld.GetValue(obj)
            ' Value types are compared to a fresh default instance, so an Integer key of 0 or a
            ' Guid.Empty key counts as unset. Reference types only fail on Nothing, so a String
            ' key of "" counts as set.
            If Value Is Nothing OrElse (fld.FieldType.IsValueType AndAlso Value.Equals(Activator.CreateInstance(fld.FieldType))) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The where clause matching the object's primary key values, e.g. "ID = 7 ".
    ''' </summary>
    Private Shared Function GetPrimaryKeyWhereSQL(ByVal obj As Object) As String
        Dim strWhere As String = ""
        For Each fld As FieldInfo In GetPrimaryKeyFields(obj)
            If strWhere <> "" Then strWhere &= " and "
            ' Uses the Name of the field's first DBPrimaryKey attribute. Conditions get no
            ' parentheses of their own; GetSelectSQL wraps the whole string in one pair, for
            ' example "where (ID = <v> and Part = <v>)".
            strWhere &= CType(fld.GetCustomAttributes(GetType(DBPrimaryKey), False)(0), DBPrimaryKey).Name & " = " & SqlGenerator.GetValueSQL(fld, obj)
        Next
        Return strWhere
    End Function

    Public Sub RetrieveObject(ByVal obj As Object)

        'Confirm that the object the caller wants to populate has a primary key attribute set.
        If DoesObjectHaveAPrimaryKeyAttribute(obj) Then
            If AreAllPrimaryKeyAttributesSet(obj) Then
                Dim cmd As New SqlCommand
                Dim da As SqlDataAdapter
                Dim ds As New DataSet
                Dim rowCount As Integer

                cmd.CommandText = SqlGenerator.GetSelectSQL(obj, GetPrimaryKeyWhereSQL(obj))
                cmd.Connection = conn

                da = New SqlDataAdapter(cmd)

                ' Fill opens and closes the connection itself if it is closed, and returns the
                ' number of rows added; zero means no row matched the key.
                rowCount = da.Fill(ds)

                If rowCount <= 0 Then
                    Throw New Exception("There was no row in the repository that matched the specified criteria.")
                End If

                ' Only the first row is read, so extra rows matching the key are ignored. Wrapping
                ' the DataTable's reader in SafeDataReader gives SetClassMembers the typed by-name
                ' getters it calls.
                Dim dr As New SafeDataReader(ds.Tables(0).CreateDataReader())
                dr.Read()
                SetClassMembers(obj, dr)
            Else
                Throw New Exception("All primary key properties must be set before retrieving a unique row.")
            End If
        Else
            Throw New Exception("Object must have a primary key to populate it with a unique row.")
        End If

    End Sub


    Public Sub CreateTableForObject(ByVal obj As Object)
        Dim cmd As New SqlCommand

        cmd.CommandText = SqlGenerator.GetCreateTableSQL(obj)
        cmd.Connection = conn

        ' SQL Server rejects the statement with a SqlException if a table of that name already
        ' exists.
        cmd.ExecuteNonQuery()
    End Sub

#End Region

#Region "Hydration"

    ''' <summary>
    ''' Same walk as SqlGenerator's version: True for the type itself or any base below Object,
    ''' which is how enum fields are recognized through System.Enum.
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

    ''' <summary>
    ''' Copies the reader's current row into every DBField-marked field of obj, walking from the
    ''' most derived class up to just below Object. The SafeDataReader getter is chosen by the
    ''' field's exact type, so each field's DBField Name must be a column present in the row.
    ''' </summary>
    Public Shared Sub SetClassMembers(ByVal obj As Object, ByVal dr As SafeDataReader)
        ' Set the field values based on the datareader data
        Dim setField As Boolean
        Dim objType As Type
        Dim fld As FieldInfo
        Dim fldAttr As Attribute
        Dim fldDBAttr As DBField
        Dim fldDBName As String

        objType = obj.GetType()

        Do

            For Each fld In objType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If fld.DeclaringType Is objType Then
                    For Each fldAttr In fld.GetCustomAttributes(GetType(DBField), True)
                        fldDBAttr = CType(fldAttr, DBField)
                        fldDBName = fldDBAttr.Name
                        ' Good field
                        setField = True
                        If fld.FieldType Is GetType(System.String) Then
                            fld.SetValue(obj, dr.GetString(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Guid) Then
                            fld.SetValue(obj, dr.GetGuid(fldDBName))
                        ElseIf fld.FieldType Is GetType(SmartDate) Then
                            fld.SetValue(obj, dr.GetSmartDate(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Int16) Then
                            fld.SetValue(obj, dr.GetInt16(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Int32) Then
                            fld.SetValue(obj, dr.GetInt32(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Int64) Then
                            fld.SetValue(obj, dr.GetInt64(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Decimal) Then
                            fld.SetValue(obj, dr.GetDecimal(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Double) Then
                            fld.SetValue(obj, dr.GetDouble(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Single) Then
                            fld.SetValue(obj, dr.GetFloat(fldDBName))
                        ElseIf fld.FieldType Is GetType(System.Boolean) Then
                            fld.SetValue(obj, dr.GetBoolean(fldDBName))
                        ElseIf TypeInheritsFrom(fld.FieldType, GetType([Enum])) Then
                            ' Enums are stored as integers: the Int32 that is read is turned into
                            ' text and parsed back into the field's enum type. For example, 2
                            ' becomes the member whose value is 2, or a bare 2 if no member has
                            ' that value.
                            fld.SetValue(obj, ([Enum].Parse(fld.FieldType, dr.GetInt32(fldDBName).ToString())))
                        Else
                            ' data type not supported
                            setField = False
                        End If
                        If setField Then
                        Else
                            ' Any type without a typed getter receives whatever dr.Item returns
                            ' for the column; FieldInfo.SetValue throws ArgumentException if that
                            ' value cannot be assigned to the field's type.
                            fld.SetValue(obj, dr.Item(fldDBName))
                        End If
                    Next
                End If
            Next

            objType = objType.BaseType

        Loop Until objType Is GetType(Object)

    End Sub

#End Region

End Class

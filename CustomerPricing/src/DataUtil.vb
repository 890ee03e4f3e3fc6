Imports System.IO
Imports ADODB
Imports ADOX
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Configuration

Public Class DataUtil

    ''' <summary>
    ''' Brings the local data file up to the bundled template. Both files hold a version in
    ''' TableVersion. When the values differ, the template's missing columns and tables, plus
    ''' all of its views and procedures, are copied into the data file, and then the data file's
    ''' version is overwritten. The template's version is returned either way.
    ''' </summary>
    Public Shared Function GetDatabaseVersion() As String

        Dim DataConnectionString As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DB:Data") ' connection string
        Dim DatabaseVersion As String
        Dim DatabaseFileVersion As String

        ' The configured connection string must contain the literal text "Data Source=[]".
        ' Here it is pointed at the template Data.Mdb beside the entry assembly, while
        ' VersionConnection targets the company's data file from GetDataConnectionString,
        ' which may create that file first.
        DataConnectionString = Replace(DataConnectionString, "Data Source=[]", "Data Source=" & GetDllLocation() & "Data.Mdb")
        Dim DatabaseConnection As New OleDbConnection(DataConnectionString)
        Dim VersionConnection As New OleDbConnection(GetDataConnectionString)
        Dim cmd As New OleDbCommand()
        Dim Tbl As Table, TmpTbl As Table, Column As Column, TmpColumn As Column

        Try
            DatabaseConnection.Open()
            VersionConnection.Open()

            cmd.Connection = VersionConnection
            cmd.CommandText = "SELECT TOP 1 Version FROM TableVersion"
            ' DatabaseVersion is the data file's version and DatabaseFileVersion is the
            ' template's; both are read with the same query on the two connections.
            DatabaseVersion = cmd.ExecuteScalar

            cmd.Connection = DatabaseConnection
            DatabaseFileVersion = cmd.ExecuteScalar
            ' Equal versions, such as "1.3" in both files, end the call here, and the Finally
            ' block still closes both connections. With the template at "1.4" and the data
            ' file at "1.3", the upgrade below runs.
            If Convert.ToDouble(DatabaseFileVersion.Replace(".", ",")) = Convert.ToDouble(DatabaseVersion.Replace(".", ",")) Then Return DatabaseFileVersion
        Catch ex As Exception
            Throw ex
        Finally
            If DatabaseConnection.State <> ConnectionState.Closed Then DatabaseConnection.Close()
            If VersionConnection.State <> ConnectionState.Closed Then VersionConnection.Close()
        End Try

        ' Each ADO connection backs an ADOX catalog: SrcCatalog reads the template and
        ' DstCatalog changes the data file.
        Dim tmpConnection As New ADODB.Connection
        Dim tmpDOConnection As New ADODB.Connection
        Dim Key As Key, ViewCommand As ADODB.Command, ProcCommand As ADODB.Command

        Dim NewTbls As ArrayList
        Dim NewView As ADOX.View
        Dim NewProcedure As Procedure
        Dim TmpViews As ArrayList
        Dim tmpStoredProcedures As ArrayList
        Dim DstCatalog As New ADOX.Catalog
        Dim SrcCatalog As New ADOX.Catalog
        Dim SrcColumn As ADOX.Column, SrcTbl As ADOX.Table
        Dim ProcName As String, ViewName As String
        Dim tmpColumnFound As Boolean
        Dim NewTableFound As Boolean
        Try
            tmpConnection.Open(DataConnectionString)
            tmpDOConnection.Open(GetDataConnectionString)
            SrcCatalog.ActiveConnection = tmpConnection
            DstCatalog.ActiveConnection = tmpDOConnection


            'Add missing columns to DstCatalog
            NewTbls = New ArrayList
            ' Tables are matched by name. A template column missing from a matching table is
            ' appended with the template column's attributes, size, scale, precision and type;
            ' existing columns are never altered or removed. Template tables with no match are
            ' only noted in NewTbls and built later. Views, which the catalog lists among its
            ' tables too, are left to the view step below.
            For Each Tbl In SrcCatalog.Tables
                If Tbl.Type = "VIEW" Then Continue For
                NewTableFound = False
                For Each TmpTbl In DstCatalog.Tables
                    If TmpTbl.Name = Tbl.Name Then
                        NewTableFound = True
                        For Each TmpColumn In Tbl.Columns
                            tmpColumnFound = False
                            For Each Column In TmpTbl.Columns
                                If Column.Name = TmpColumn.Name Then
                                    tmpColumnFound = True
                                End If
                            Next
                            If tmpColumnFound = False Then
                                Dim DstColumn As ADOX.Column
                                DstColumn = New ADOX.Column
                                With DstColumn
                                    .Name = TmpColumn.Name
                                    .Attributes = TmpColumn.Attributes
                                    .DefinedSize = TmpColumn.DefinedSize
                                    .NumericScale = TmpColumn.NumericScale
                                    .Precision = TmpColumn.Precision
                                    .Type = TmpColumn.Type
                                End With
                                TmpTbl.Columns.Append(DstColumn, ADOX.DataTypeEnum.adVarWChar)
                            End If
                        Next
                    End If
                Next
                If NewTableFound = False Then
                    NewTbls.Add(Tbl.Name)
                End If
            Next

            'Update Views
            'To update a view, remove it first, then re-add it.
            TmpViews = New ArrayList
            ' Names are copied into a list before deleting, so the Views collection is not
            ' changed while it is being enumerated. Every view in the data file is dropped,
            ' including any the template lacks, and each template view is then recreated from
            ' its command text.
            For Each NewView In DstCatalog.Views
                TmpViews.Add(NewView.Name)
            Next
            For Each ViewName In TmpViews
                DstCatalog.Views.Delete(ViewName)
            Next

            NewView = Nothing
            For Each NewView In SrcCatalog.Views

                ViewCommand = New ADODB.Command
                ViewCommand.CommandText = NewView.Command.CommandText
                DstCatalog.Views.Append(NewView.Name, ViewCommand)
            Next

            'Update Stored Procedures
            'To update a procedure, remove it first, then re-add it.
            tmpStoredProcedures = New ArrayList
            ' Procedures follow the same delete-all-then-recreate rule as views.
            For Each NewProcedure In DstCatalog.Procedures
                tmpStoredProcedures.Add(NewProcedure.Name)
            Next
            For Each ProcName In tmpStoredProcedures
                DstCatalog.Procedures.Delete(ProcName)
            Next

            NewProcedure = Nothing
            For Each NewProcedure In SrcCatalog.Procedures
                ProcCommand = New ADODB.Command
                ProcCommand.CommandText = NewProcedure.Command.CommandText
                DstCatalog.Procedures.Append(NewProcedure.Name, ProcCommand)
            Next

            If NewTbls.Count > 0 Then

                ' Add new tables
                For i As Integer = 0 To NewTbls.Count - 1
                    ' Each new table gets the template's columns first and its keys
                    ' afterwards, since a key names columns that must already exist in the
                    ' table.
                    Dim NewTbl As Table
                    NewTbl = New Table
                    SrcTbl = SrcCatalog.Tables(NewTbls.Item(i))

                    NewTbl.Name = SrcTbl.Name

                    For cid As Integer = 0 To SrcTbl.Columns.Count - 1
                        SrcColumn = SrcTbl.Columns.Item(cid)

                        Dim Newcol As Column
                        Newcol = New Column
                        With Newcol
                            .Name = SrcColumn.Name
                            .DefinedSize = SrcColumn.DefinedSize
                            .NumericScale = SrcColumn.NumericScale
                            .Precision = SrcColumn.Precision
                            .Type = SrcColumn.Type
                            ' ParentCatalog is set before AutoIncrement, Seed and Increment
                            ' are touched, because ADOX exposes these provider-specific
                            ' properties only once the column is tied to a catalog.
                            .ParentCatalog = DstCatalog
                            .Properties("AutoIncrement").Value = SrcColumn.Properties("AutoIncrement").Value
                            .Properties("Seed").Value = SrcColumn.Properties("Seed").Value
                            .Properties("Increment").Value = SrcColumn.Properties("Increment").Value
                        End With
                        NewTbl.Columns.Append(Newcol)
                    Next

                    Dim newKey As ADOX.Key
                    Dim colName As String

                    ' Keys are copied by name, type, related table and the names of their columns
                    ' with their related columns, in template order.
                    For Each Key In SrcTbl.Keys
                        newKey = New ADOX.Key
                        newKey.Name = Key.Name
                        newKey.Type = Key.Type
                        newKey.RelatedTable = Key.RelatedTable

                        For Each KeyColumn As ADOX.Column In Key.Columns
                            colName = KeyColumn.Name
                            newKey.Columns.Append(colName)
                            newKey.Columns(colName).RelatedColumn = KeyColumn.RelatedColumn
                        Next


                        NewTbl.Keys.Append(newKey)
                    Next

                    ' The table is added to the data file only after all of its columns and
                    ' keys are defined.
                    DstCatalog.Tables.Append(NewTbl)
                Next

            End If

            ' UPDATE VERSION
            VersionConnection.Open()
            cmd.Connection = VersionConnection

            ' OleDb parameters are positional, so "?" takes the single added parameter
            ' whatever its name. With no WHERE clause, every row of TableVersion gets the
            ' template's version, e.g. "1.4".
            cmd.CommandText = "UPDATE TableVersion SET Version=?"
            cmd.Parameters.Add(New OleDbParameter("@Version", DatabaseFileVersion))
            cmd.ExecuteNonQuery()

            tmpConnection.Close()
            tmpDOConnection.Close()

        Catch ex As Exception

            Throw ex

        Finally

            ' Runs on success and failure alike, so each of the three connections is closed if
            ' still open; an exception from any step above is rethrown after this.
            If tmpDOConnection.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpDOConnection.Close()
            If tmpConnection.State <> ADODB.ObjectStateEnum.adStateClosed Then tmpConnection.Close()
            If VersionConnection.State <> ConnectionState.Closed Then VersionConnection.Close()

        End Try

        Return DatabaseFileVersion

    End Function

    ''' <summary>
    ''' Derives the local data file from the stored company file location by swapping its
    ''' extension, e.g. C:\Books\Sample.QBW becomes C:\Books\Sample.mdb. An existing file is
    ''' reused; otherwise the template data.mdb is copied there from the entry assembly's
    ''' folder. An empty location or a failed copy raises an ApplicationException.
    ''' </summary>
    Public Shared Function GetDataFilePath() As String
        Dim DataFile As String
        Dim DataFileExtOffset As Integer
        Dim DataFileLocation As String = QBUtil.GetQBFileLocation
        If DataFileLocation = "" Then
            Throw New ApplicationException("Could not get the QB file location")
        End If
        DataFileExtOffset = DataFileLocation.LastIndexOf(".")
        DataFile = DataFileLocation.Substring(0, DataFileExtOffset) & ".mdb"

        'Use the existing file
        If File.Exists(DataFile) = True Then Return DataFile

        'Create a new one
        Try
            System.IO.File.Copy(GetDllLocation() & "data.mdb", DataFile)
            Return DataFile
        Catch
            Throw New ApplicationException("Could not create data file at:" & vbCrLf & DataFile)
        End Try

    End Function

    ''' <summary>
    ''' Calling this may create the data file as a side effect, through GetDataFilePath.
    ''' </summary>
    Public Shared Function GetDataConnectionString() As String
        Dim DataConnectionString As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DB:Data") ' connection string
        DataConnectionString = Replace(DataConnectionString, "Data Source=[]", "Data Source=" & GetDataFilePath)
        Return DataConnectionString
    End Function

    Public Shared Function GetDllLocation() As String
        Dim returnPath As String
        returnPath = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        returnPath = Path.GetDirectoryName(returnPath) & Path.DirectorySeparatorChar
        Return returnPath
    End Function

End Class

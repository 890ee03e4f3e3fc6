' Stands in for QuickBooks and its SDK session manager (QBFC4Lib.QBSessionManager).
' The company file QuickBooks "has open" is the XML file that the environment variable
' QBFC_COMPANY_FILE names (format: see SampleCompany.xml). With the variable unset QuickBooks is not
' running, and with the file missing no company is open: OpenConnection2 and BeginSession then
' throw a COMException with a message. Queries answer from the file; invoice, sales order and sales
' receipt adds are checked, given a TxnID, TxnNumber and (if none was sent) RefNumber, and written
' back to the file, so later queries see them.

Public Class QBSessionManager

    Private Const CompanyFileVariable As String = "QBFC_COMPANY_FILE"
    Private Shared ReadOnly TxnKinds() As String = {"Invoice", "SalesOrder", "SalesReceipt"}
    Private Shared ReadOnly ItemKinds() As String = {"ItemNonInventory", "ItemInventory", "ItemService", "ItemOtherCharge", "ItemSubtotal"}

    Private mConnected As Boolean
    Private mFile As String
    Private mCompany As XDocument

    Public Sub OpenConnection2(ByVal appID As String, ByVal appName As String, ByVal connType As ENConnectionType)
        If mConnected Then Throw New COMException("A connection is already open.")
        If Environment.GetEnvironmentVariable(CompanyFileVariable) = "" Then
            Throw New COMException("Could not start QuickBooks: no company file is open (" & CompanyFileVariable & " is not set).")
        End If
        mConnected = True
    End Sub

    ''' <summary>An empty qbFile means the company file QuickBooks has open.</summary>
    Public Sub BeginSession(ByVal qbFile As String, ByVal mode As ENOpenMode)
        If Not mConnected Then Throw New COMException("No connection is open.")
        If mCompany IsNot Nothing Then Throw New COMException("A session has already begun.")
        If qbFile = "" Then qbFile = Environment.GetEnvironmentVariable(CompanyFileVariable)
        If Not File.Exists(qbFile) Then Throw New COMException("QuickBooks could not open the company file """ & qbFile & """.")
        mFile = Path.GetFullPath(qbFile)
        mCompany = XDocument.Load(mFile)
    End Sub

    Public Sub EndSession()
        RequireSession()
        mCompany = Nothing
    End Sub

    Public Sub CloseConnection()
        mCompany = Nothing
        mConnected = False
    End Sub

    ''' <summary>The company file's QBXMLVersions, e.g. {"1.0", "2.0", "2.1"}.</summary>
    Public ReadOnly Property QBXMLVersionsForSession As String()
        Get
            RequireSession()
            Return mCompany.Root.@QBXMLVersions.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Get
    End Property

    Public Function CreateMsgSetRequest(ByVal country As String, ByVal major As Short, ByVal minor As Short) As IMsgSetRequest
        If Not QBXMLVersionsForSession.Contains(major & "." & minor) Then
            Throw New COMException("The company file does not support qbXML version " & major & "." & minor & ".")
        End If
        Return New MsgSetRequest
    End Function

    Public Function GetCurrentCompanyFileName() As String
        RequireSession()
        Return mFile
    End Function

    ''' <summary>
    ''' Answers the requests in order. A failed request ends the set; with roeRollback the adds
    ''' made before it are undone. The file is saved when adds remain.
    ''' </summary>
    Public Function DoRequests(ByVal request As IMsgSetRequest) As IMsgSetResponse
        RequireSession()
        Dim rq As MsgSetRequest = request
        Dim before As New XDocument(mCompany)
        Dim answer As New MsgSetResponse
        Dim added As Boolean
        For Each r As XmlBound In rq.Requests
            Dim response As Response
            If TypeOf r Is Query Then
                response = RunQuery(r)
            ElseIf TypeOf r Is Txn Then
                response = AddTxn(r)
                added = added Or response.StatusCode = 0
            Else
                response = Display(r)
            End If
            answer.Responses.Add(response)
            If response.StatusCode > 1 Then
                If rq.OnError = ENRqOnError.roeRollback Then
                    mCompany = before
                    added = False
                End If
                Exit For
            End If
        Next
        If added Then mCompany.Save(mFile)
        Return answer
    End Function

    Private Sub RequireSession()
        If mCompany Is Nothing Then Throw New COMException("No session has begun.")
    End Sub

    Private Function RunQuery(ByVal q As Query) As Response
        Dim kind As String = q.Element.Name.LocalName
        Dim list As AnswerList = q.NewAnswer()
        Dim found As IEnumerable(Of XElement) = mCompany.Root.Elements(kind)
        Dim ids As List(Of String) = q.Element.<ListID>.Select(Function(e) e.Value).ToList
        If ids.Count > 0 Then
            ' Asked for by ListID: every one must exist, active or not.
            For Each id As String In ids
                If Find({kind}, id) Is Nothing Then
                    Return New Response(500, "The company file has no " & kind & " with ListID """ & id & """.", "rt" & kind & "QueryRs", list)
                End If
            Next
            found = ids.Select(Function(id) Find({kind}, id))
        Else
            If q.Element.@ActiveStatus = CInt(ENActiveStatus.asActiveOnly).ToString Then
                found = found.Where(Function(e) e.@IsActive <> "false")
            End If
            Dim types As List(Of String) = q.Element.<AccountType>.Select(Function(e) e.Value).ToList
            If types.Count > 0 Then found = found.Where(Function(e) types.Contains(e.@AccountType))
            If q.Element.@ListIDWithChildren IsNot Nothing Then
                Dim family As List(Of String) = WithChildren(q.Element.@ListIDWithChildren)
                found = found.Where(Function(e) family.Contains(e.<CustomerRef>.@ListID))
            End If
        End If
        Dim isTxn As Boolean = TxnKinds.Contains(kind)
        ' Transactions come in date order, and in the order they were entered on the same date.
        If isTxn Then found = found.OrderBy(Function(e) Date.Parse(e.@TxnDate, CultureInfo.InvariantCulture))
        Dim count As Integer
        For Each e As XElement In found
            list.AddItem(If(isTxn, New Txn(e, False, q.Element.@IncludeLineItems = "true"), New ListRet(e)))
            count += 1
        Next
        If count = 0 Then
            Return New Response(1, "No " & kind & " in the company file matches the query.", "rt" & kind & "QueryRs", list)
        End If
        Return New Response(0, "Status OK", "rt" & kind & "QueryRs", list)
    End Function

    ''' <summary>The customer and every job or sub-customer under it, at any depth.</summary>
    Private Function WithChildren(ByVal customerID As String) As List(Of String)
        Dim ids As New List(Of String) From {customerID}
        Dim i As Integer
        Do While i < ids.Count
            Dim parent As String = ids(i)
            ids.AddRange(mCompany.Root.<Customer>.Where(Function(c) c.@Parent = parent).Select(Function(c) c.@ListID))
            i += 1
        Loop
        Return ids
    End Function

    Private Function Find(ByVal kinds() As String, ByVal listID As String) As XElement
        Return mCompany.Root.Elements.FirstOrDefault(Function(e) kinds.Contains(e.Name.LocalName) AndAlso e.@ListID = listID)
    End Function

    ''' <summary>The list kinds a reference may point at, from its name: TermsRef is StandardTerms.</summary>
    Private Shared Function RefKinds(ByVal refName As String) As String()
        Select Case refName
            Case "ItemRef" : Return ItemKinds
            Case "TermsRef" : Return {"StandardTerms"}
            Case "DepositToAccountRef" : Return {"Account"}
            Case Else : Return {refName.Substring(0, refName.Length - 3)}
        End Select
    End Function

    ''' <summary>
    ''' Checks every reference, fills in what QuickBooks assigns and appends the transaction. Each
    ''' priced line gets its unit price as Rate (Amount / Quantity, or Amount without a quantity),
    ''' so the price history sees unit prices; subtotal lines get none.
    ''' </summary>
    Private Function AddTxn(ByVal t As Txn) As Response
        Dim x As New XElement(t.Element)
        Dim kind As String = x.Name.LocalName
        Dim responseType As String = "rt" & kind & "AddRs"
        x.Descendants.Where(Function(e) Not e.HasAttributes AndAlso Not e.HasElements).Remove()
        If x.<CustomerRef>.@ListID Is Nothing Then Return New Response(3000, "The " & kind & " names no customer.", responseType, Nothing)
        For Each r As XElement In x.Descendants.Where(Function(e) e.Name.LocalName.EndsWith("Ref")).ToList
            If Find(RefKinds(r.Name.LocalName), r.@ListID) Is Nothing Then
                Return New Response(3140, "The " & kind & " refers to " & r.Name.LocalName & " """ & r.@ListID & """, which the company file does not have.", responseType, Nothing)
            End If
        Next
        For Each line As XElement In x.<Line>
            Dim item As XElement = Find(ItemKinds, line.<ItemRef>.@ListID)
            If item IsNot Nothing AndAlso item.Name.LocalName <> "ItemSubtotal" AndAlso line.@Amount IsNot Nothing Then
                Dim amount As Double = Double.Parse(line.@Amount, CultureInfo.InvariantCulture)
                Dim quantity As Double = If(line.@Quantity Is Nothing, 0, Double.Parse(line.@Quantity, CultureInfo.InvariantCulture))
                line.@Rate = Math.Round(If(quantity = 0, amount, amount / quantity), 5).ToString(CultureInfo.InvariantCulture)
            End If
        Next
        If x.@TxnDate Is Nothing Then x.@TxnDate = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim txns As IEnumerable(Of XElement) = mCompany.Root.Elements.Where(Function(e) TxnKinds.Contains(e.Name.LocalName))
        Dim number As Integer = CInt(txns.Select(Function(e) Val(e.@TxnNumber)).DefaultIfEmpty(0).Max) + 1
        If x.@RefNumber Is Nothing Then
            x.@RefNumber = (mCompany.Root.Elements(kind).Select(Function(e) Val(e.@RefNumber)).DefaultIfEmpty(0).Max + 1).ToString
        End If
        x.ReplaceAttributes(New XAttribute("TxnID", "TXN-" & number), New XAttribute("TxnNumber", number), x.Attributes.ToList)
        mCompany.Root.Add(x)
        Return New Response(0, "Status OK", responseType, New Txn(mCompany.Root.Elements.Last, False))
    End Function

    ''' <summary>Shows the transaction: nothing to show here, so only the TxnID is checked.</summary>
    Private Function Display(ByVal d As TxnDisplayMod) As Response
        Dim id As String = d.Element.@TxnID
        If mCompany.Root.Elements.Any(Function(e) TxnKinds.Contains(e.Name.LocalName) AndAlso e.@TxnID = id) Then
            Return New Response(0, "Status OK", "rtTxnDisplayModRs", Nothing)
        End If
        Return New Response(3120, "The company file has no transaction with TxnID """ & id & """.", "rtTxnDisplayModRs", Nothing)
    End Function

End Class

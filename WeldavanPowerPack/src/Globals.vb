Imports CustomerPricing

''' <summary>
''' Holds application-wide state and reloads the cached QuickBooks lookup lists into it.
''' RefreshLists first checks the database version, then loads each list in turn while the splash
''' window shows progress, and closes the QuickBooks session at the end. The Refreshing flag, which
''' startup code also sets, makes overlapping calls return without doing anything.
''' </summary>
Module Globals

#Region " Public members "
    Public DatabaseVersion As String = ""
    Public QBVersionSupported As Double
    Public Refreshing As Boolean = False

    Public GProductList As ProductList
    Public GShipMethodList As ShipMethodList
    Public GTemplateList As TemplateList
    Public GCustomerList As CustomerList
    Public GTermsList As TermsList
    Public GSalesRepList As SalesRepList
    Public GDepositToAccountList As DepositToAccountList
    Public GPaymentMethodList As PaymentMethodList
    Public ComputerCode As String
    Public RegistrationCode As String

    Public ASM As AppSettingsManager
    Public Const MessagesTitle As String = "Brilatec PowerPack"
#End Region

#Region " Public methods "

    Public Sub RefreshLists()
        ' A call made while a refresh is under way returns at once, including one reached through
        ' Application.DoEvents below.
        If Refreshing Then
            Exit Sub
        End If
        ' Held so that each ShowSplash below keeps the window visible instead of flashing it.
        Splash.SplashHold()

        'Atempt to load database to see if there is a prolem
        'with current one, then close connection
        Try
            ' Runs before Refreshing is set, so a database failure leaves the flag clear.
            DatabaseVersion = DataUtil.GetDatabaseVersion
        Catch ex As Exception
            Splash.SplashHide()
            Throw New ApplicationException("The current database is not the newest", ex)
        End Try

		Refreshing = True
		Try
			Try

				Splash.ShowSplash("Loading Product list from QuickBooks...")
				' Pumps pending messages so the new splash text is painted before the blocking
				' QuickBooks query.
				Application.DoEvents()
                GProductList = CustomerPricing.LookupLists.ProductList(True)

                Splash.ShowSplash("Loading Customer list from QuickBooks...")
                Application.DoEvents()
                GCustomerList = CustomerPricing.LookupLists.CustomerList(True)
            Catch ex As Exception
                Throw ex
            End Try

			Try
				Splash.ShowSplash("Loading ShipMethod list from QuickBooks...")
				Application.DoEvents()
                GShipMethodList = CustomerPricing.LookupLists.ShipMethodList(True)
            Catch ex As Exception
                ' The rethrown exception names the list that failed and puts the original message
                ' on the next line.
                Throw New ApplicationException("Error loading ShipMethod list" + vbCrLf + ex.Message)
            End Try

			Try
				Splash.ShowSplash("Loading Terms list from QuickBooks...")
				Application.DoEvents()
                GTermsList = CustomerPricing.LookupLists.TermsList(True)
            Catch ex As Exception
                Throw New ApplicationException("Error loading Terms list" + vbCrLf + ex.Message)
            End Try

			Try
				Splash.ShowSplash("Loading Sales list from QuickBooks...")
				Application.DoEvents()
                GSalesRepList = CustomerPricing.LookupLists.SalesRepList(True)
            Catch ex As Exception
                Throw New ApplicationException("Error loading SalesRep list" + vbCrLf + ex.Message)
            End Try

			Try
				Splash.ShowSplash("Loading DepositToAccount list from QuickBooks...")
				Application.DoEvents()
                ' Failures loading this list and the payment method list are ignored, and the
                ' global keeps its previous value, which is Nothing on the first load.
                GDepositToAccountList = CustomerPricing.LookupLists.DepositToAccountList(True)
            Catch ex As Exception
            End Try

			Try
				Splash.ShowSplash("Loading PaymentMethod from QuickBooks...")
				Application.DoEvents()
                GPaymentMethodList = CustomerPricing.LookupLists.PaymentMethodList(True)
            Catch ex As Exception
            End Try

        Catch ex As Exception

            Throw ex
		Finally
			' Runs on success and failure alike, so no QuickBooks session is left open by this
			' method, and a failed refresh leaves the flag clear and the splash hidden.
			QBUtil.EndSessionCloseConnection()
			Refreshing = False
			Splash.SplashHide()
		End Try
    End Sub

#End Region


End Module

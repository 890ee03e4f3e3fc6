Imports CSLA.ActiveResources

''' <summary>
''' Arguments for a required-field rule; uses the given description, or else the localized
''' "Required" resource, " - " and the property name.
''' </summary>
Public Class RequiredRuleArgs
	Inherits BrokenRules.RuleArgs

	Public Sub New(ByVal PropertyName As String, Optional ByVal Description As String = "")
		MyBase.New(PropertyName)

           If Description <> "" Then
               Me.Description = Description
           Else
               Me.Description = Strings.GetResourceString("Required") & " - " & PropertyName
           End If
       End Sub

End Class

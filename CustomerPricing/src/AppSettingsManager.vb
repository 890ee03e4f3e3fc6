Imports System.Xml
Imports System.IO
Imports System.Reflection

''' <summary>
''' Provides access to the application settings at runtime.
''' </summary>
Public Class AppSettingsManager

	#Region " Class Members "

    ''' <summary>
    ''' The single shared instance handed out by GetManager, so every caller reads and edits the
    ''' same in-memory document and shares one pending-changes flag.
    ''' </summary>
    Private Shared asm As AppSettingsManager
   ''' <summary>
   ''' In-memory copy of the configuration file; all reads and edits go through it, and nothing
   ''' reaches disk until Save runs.
   ''' </summary>
   Private xml As XmlDocument
   Private configFileName As String = String.Empty
   ''' <summary>
   ''' The appSettings node under the document root; every key lookup is an XPath query relative to
   ''' it, so it must be looked up again whenever the document is reloaded.
   ''' </summary>
   Private appSettingsElement As XmlElement
   ''' <summary>
   ''' Set by every edit that changes the document and cleared by Save and AbandonChanges; Save
   ''' writes only while it is True.
   ''' </summary>
   Private dirty As Boolean = False

   #End Region

   #Region " Constructors "

   ''' <summary>
   ''' Creates the instance on the first call and returns the same one afterwards; if construction
   ''' throws, the field stays Nothing and the next call tries again.
   ''' </summary>
   Public Shared Function GetManager() As AppSettingsManager
		If asm Is Nothing Then
         asm = New AppSettingsManager
			Return asm
		Else
			Return asm
		End If
	End Function

	''' <summary>
	''' Private constructor.
	''' </summary>
	Private Sub New()
		' The entry assembly path plus ".config" names the file; for example an entry assembly at
		' C:\App\Pricing.exe gives C:\App\Pricing.exe.config.
		configFileName = Me.GetConfigurationFilePath & ".config"
		If File.Exists(configFileName) Then
			Try
				xml = New XmlDocument
				xml.Load(configFileName)

				' Get the <appSettings> element.
				appSettingsElement = xml.SelectSingleNode("//configuration/appSettings")
				' A file without an appSettings section gets an empty one added in memory only;
				' the flag stays False, so the section is written only if some other edit follows.
				If appSettingsElement Is Nothing Then
					appSettingsElement = xml.CreateElement("appSettings")
                    xml.DocumentElement.AppendChild(appSettingsElement)
				End If
			Catch ex As Exception
				Throw New ApplicationException("Unable to load the configuration file for this application.", ex)
			End Try
		Else
			Throw New ApplicationException("This application (" & Me.GetConfigurationFilePath & " has no configuration file.")
		End If
	End Sub

#End Region

#Region " Public Methods "

   ''' <summary>
   ''' Returns the raw value attribute, encoded comma markers included; a missing key falls through
   ''' to the end and returns Nothing, which the typed overload relies on.
   ''' </summary>
   Public Function GetValue(ByVal aKey As String) As String
      Dim node As XmlElement = appSettingsElement.SelectSingleNode("add[@key='" & aKey & "']")
      If Not node Is Nothing Then
         Return node.GetAttribute("value")
      End If
   End Function

   Public Function GetValue(ByVal aKey As String, ByVal aType As System.Type) As Object
      Dim tStr As String
      tStr = GetValue(aKey)
      ' A missing key yields Nothing rather than an exception; conversion failures from
      ' Convert.ChangeType are rethrown to the caller.
      If Not tStr Is Nothing Then
         Try
            ' Only the String case turns encoded markers back into commas, and it returns the
            ' whole stored value, list separators included, as one string.
            If aType Is GetType(String) Then
               Dim s As String
               s = CType(Convert.ChangeType(tStr, GetType(String)), String)
               Return _decodeCommas(s)
            End If
            Return Convert.ChangeType(tStr, aType)
         Catch ex As Exception
            Throw ex
         End Try
      Else
         Return Nothing
      End If
   End Function    ' GetValue

   ''' <summary>
   ''' Splits the stored value on raw commas, turns markers back into commas and converts each piece
   ''' to aType; for example "5,10,20" with Integer gives three boxed Integers 5, 10 and 20, and a
   ''' missing key gives Nothing.
   ''' </summary>
   Public Function GetValues(ByVal aKey As String, ByVal aType As System.Type) As Object()
      Dim tStrArray() As String
      tStrArray = _GetValues(aKey)
      If Not tStrArray Is Nothing Then
         Dim tObjects(tStrArray.Length - 1) As Object
         Dim i As Integer
         Try
            For i = 0 To tStrArray.Length - 1
		         tObjects(i) = Convert.ChangeType(_decodeCommas(tStrArray(i)), aType)
	      	Next
            Return tObjects
         Catch ex As Exception
            Throw ex
         End Try 
      Else
         Return Nothing
      End If

   End Function

   ''' <summary>
   ''' Default property, so manager("Key") is a test that the key exists, not a read of its value.
   ''' </summary>
   Default Public ReadOnly Property KeyExists(ByVal aKey As String) As Boolean
      Get
         Dim node As XmlElement = appSettingsElement.SelectSingleNode("add[@key='" & aKey & "']")
		  If node Is Nothing Then
            Return False
         Else
            Return True
         End If
      End Get
   End Property

   ''' <summary>
   ''' Converts aValue to text, trims it and searches the split list for an exact, case-sensitive
   ''' match; a missing key gives False.
   ''' </summary>
   Public ReadOnly Property ValueExists(ByVal aKey As String, ByVal aValue As Object) As Boolean
      Get
         Dim sValue As String
         Try
            sValue = CType(Convert.ChangeType(aValue, GetType(String)), String)
         Catch ex As Exception
            Throw ex
         End Try
         Dim values() As String = _GetValues(aKey)
         If values Is Nothing Then
            Return False
         Else
            Return Array.IndexOf(values, _encodeCommas(sValue.Trim)) >= 0
         End If
      End Get
   End Property

   ''' <summary>
   ''' Appends one trimmed value to the comma-separated list of aKey, or creates the key holding
   ''' that value; commas inside the value are replaced by a marker so later splits keep it whole.
   ''' </summary>
   Public Sub AddValue(ByVal aKey As String, ByVal newValue As Object)
      Dim s As String
      Try
         s = CType(Convert.ChangeType(newValue, GetType(String)), String)
      Catch ex As Exception
         Throw ex
      End Try
      If Me.KeyExists(aKey) Then
         ' Data exists.
         ' Key Exists.
         Dim e As XmlElement = _GetSettingsElement(aKey)
         Dim values As String() = _GetValues(aKey)
            ' An exact match among the stored pieces means the value is already present, so the
            ' call returns without changing the document or the flag.
            Dim index As Integer = Array.IndexOf(values, _encodeCommas(s.Trim))
            If index >= 0 Then
               ' ALREADY an element with value s. Do NOT add a "dup."
               Return
            End If
            ' The new piece goes after the existing raw value; for example stored "a,b" plus "c"
            ' becomes "a,b,c", and an empty stored value plus "c" becomes "c".
            e.SetAttribute("value", If(Me.GetValue(aKey) = "", "", Me.GetValue(aKey) & ",") & _encodeCommas(s.Trim))
            dirty = True
      Else
         ' Key does not exist; Create it.
         _CreateSettingsElement(aKey, s.Trim)
      End If
   End Sub

	''' <summary>
	''' Adds each element in order through AddValue, so duplicates are skipped and a conversion
	''' failure stops the loop with the earlier elements already added.
	''' </summary>
	Public Sub AddValues(ByVal aKey As String, ByVal newValues() As Object)
      Dim i As Integer
      For i = 0 To newValues.Length - 1
         Try
            AddValue(aKey, Convert.ChangeType(newValues(i), GetType(String)))
         Catch ex As Exception
            Throw ex
         End Try
      Next
   End Sub

   ''' <summary>
   ''' Swaps one trimmed value in the list for another at the same position; a missing key or a
   ''' missing old value throws ApplicationException.
   ''' </summary>
   Public Sub Replace(ByVal aKey As String, ByVal oldValue As Object, ByVal newValue As Object)
      Dim e As XmlElement
      e = _GetSettingsElement(aKey)
      If e Is Nothing Then
         Throw New ApplicationException("The key " & aKey & " does not exist.")
      End If
      Dim values() As String
      values = _GetValues(aKey)
      Dim sOldValue As String
      Dim sNewValue As String
      Try
         sOldValue = CType(Convert.ChangeType(oldValue, GetType(String)), String)
         sNewValue = CType(Convert.ChangeType(newValue, GetType(String)), String)
      Catch ex As Exception
         Throw ex
      End Try
      Dim index As Integer
      index = Array.IndexOf(values, _encodeCommas(sOldValue.Trim))
      If index >= 0 Then
         values(index) = sNewValue.Trim
         ' The whole list is encoded and joined again; pieces that are already encoded hold no raw
         ' comma and stay unchanged, so only the new value can gain markers.
         e.SetAttribute("value", String.Join(",", _encodeCommas(values)))
         dirty = True
      Else
         Throw New ApplicationException("The value " & sOldValue.Trim & " does not exist in the configuration setting with the key " & aKey & ".")
      End If
   End Sub    ' Replace

   ''' <summary>
   ''' Drops the whole key element; a missing key is ignored.
   ''' </summary>
   Public Sub Remove(ByVal aKey As String)
      Dim e As XmlElement
      e = _GetSettingsElement(aKey)
      If Not e Is Nothing Then
         e.ParentNode.RemoveChild(e)
         dirty = True
      End If
   End Sub

   ''' <summary>
   ''' Removes one trimmed value from the list of aKey; a missing key or value leaves the document
   ''' and the flag untouched.
   ''' </summary>
   Public Sub RemoveValue(ByVal aKey As String, ByVal aValue As Object)
      Dim e As XmlElement
      e = _GetSettingsElement(aKey)
      If Not e Is Nothing Then
         Dim values() As String
         values = _GetValues(aKey)
         If Not values Is Nothing Then
            Dim s As String
            Dim index As Integer
            Try
               s = CType(Convert.ChangeType(aValue, GetType(String)), String)
            Catch ex As Exception
               Throw ex
            End Try
            index = Array.IndexOf(values, _encodeCommas(s.Trim))
            If index >= 0 Then
               ' Value found;
               Dim newArray(values.Length - 2) As String
               If index = 0 Then
                  Array.Copy(values, 1, newArray, 0, values.Length - 1)
               Else
                  Array.Copy(values, 0, newArray, 0, index)
                  ' Copies the pieces before and after index; for example removing index 1 from
                  ' a,b,c,d copies a, then c,d, giving a,c,d.
                  Array.Copy(values, index + 1, newArray, index, values.Length - (index + 1))
               End If
               e.SetAttribute("value", String.Join(",", _encodeCommas(newArray)))
               dirty = True
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Overwrites the configuration file with the in-memory document only if something changed since
   ''' the last load or save, then clears the flag.
   ''' </summary>
   Public Sub Save()
		Try
         If dirty Then
            xml.Save(configFileName)
            dirty = False
         End If
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	''' <summary>
	''' Check if the config file has pending changes that were neither saved nor abandoned.
	''' </summary>
	Public ReadOnly Property HasPendingChanges() As Boolean
		Get
         Return dirty
		End Get
	End Property

   ''' <summary>
	''' Determines if a settings value has changed since it was read from the config file.
	''' </summary>
	''' <param name="aKey">The Key name of the setting.</param>
	Public Function HasSettingChanged(ByVal aKey As String) As Boolean
		' Compares against the framework's own reading of the configuration file, not the
		' in-memory document; a key absent there falls through and returns False.
		Dim fileValue As String = System.Configuration.ConfigurationSettings.AppSettings.Get(aKey)
		If Not fileValue Is Nothing Then
			Return fileValue <> Me.GetValue(aKey)
		End If
	End Function
   ''' <summary>
   ''' Forget all changes pending.
   ''' </summary>
   Public Sub AbandonChanges()
      ' Loads into a separate document first, so a failed load leaves the current document and its
      ' pending edits as they were.
      Dim newXml As New XmlDocument
      Try
         newXml.Load(configFileName)
      Catch ex As Exception
         Throw ex
      End Try
      xml = newXml
      ' The settings element is looked up again because the old one belongs to the discarded
      ' document; a missing section is recreated as in the constructor.
      appSettingsElement = xml.SelectSingleNode("//configuration/appSettings")
      If appSettingsElement Is Nothing Then
         appSettingsElement = xml.CreateElement("appSettings")
         xml.DocumentElement.AppendChild(appSettingsElement)
      End If
      dirty = False
   End Sub

#End Region

#Region " XML Generation Methods "

   ''' <summary>
   ''' Returns the live element, not a copy; edits made directly on it do not set the
   ''' pending-changes flag.
   ''' </summary>
   Public Function GetAppSettingsElement() As XmlElement
      Return appSettingsElement
   End Function

   ''' <summary>
   ''' Appends a new add element with an empty value and marks the document changed; it does not
   ''' look for an existing key, so AddValue checks KeyExists first.
   ''' </summary>
   Private Function _CreateSettingsElement(ByVal aKey As String) As XmlElement
      Dim tElem As XmlElement
      tElem = xml.CreateElement("add")
      tElem.SetAttribute("key", aKey)
      tElem.SetAttribute("value", "")
      appSettingsElement.AppendChild(tElem)
      dirty = True
      Return tElem
   End Function

   Private Function _CreateSettingsElement(ByVal aKey As String, ByVal aValue As String) As XmlElement
      Dim tElem As XmlElement
      tElem = _CreateSettingsElement(aKey)
      tElem.SetAttribute("value", _encodeCommas(aValue))
      Return tElem
   End Function

   ''' <summary>
   ''' Finds the first add element whose key attribute equals aKey exactly, or Nothing.
   ''' </summary>
   Private Function _GetSettingsElement(ByVal aKey As String) As XmlElement
      Return appSettingsElement.SelectSingleNode("add[@key='" & aKey & "']")
   End Function

   ''' <summary>
   ''' Splits on raw commas only, leaving markers inside their pieces; a missing key returns Nothing
   ''' by falling through, and an empty value gives a one-element array holding an empty string.
   ''' </summary>
   Private Function _GetValues(ByVal aKey As String) As String()
      Dim node As XmlElement = appSettingsElement.SelectSingleNode("add[@key='" & aKey & "']")
      If Not node Is Nothing Then
         Dim separators() As Char = {","c}
         Return node.GetAttribute("value").Split(separators)
      End If
   End Function

   ''' <summary>
   ''' Encodes a String Value.
   ''' </summary>
   ''' <param name="aValue">The String to encode.</param>
   ''' <returns>The encoded String.</returns>
   Private Function _encodeCommas(ByVal aValue As String) As String
      ' Replacing each raw comma with the marker lets a value sit inside the comma-separated list.
      Return aValue.Replace(",", "&amp;comma;")
   End Function

   Private Function _decodeCommas(ByVal aValue As String) As String
      Return aValue.Replace("&amp;comma;", ",")
   End Function

   ''' <summary>
   ''' Encodes in place and returns the same array, so the caller's array is changed as well.
   ''' </summary>
   Private Function _encodeCommas(ByVal values() As String) As String()
      Dim i As Integer
      For i = 0 To values.Length - 1
         values(i) = _encodeCommas(values(i))
      Next
      Return values
   End Function

   Private Function _decodeCommas(ByVal values() As String) As String()
      Dim i As Integer
      For i = 0 To values.Length - 1
         values(i) = _decodeCommas(values(i))
      Next
      Return values
   End Function

   Public Function GetConfigurationFilePath() As String
      Dim p As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
      p = Path.ChangeExtension(p, Nothing)
      Return p
   End Function

#End Region

End Class    ' AppSettingsManager

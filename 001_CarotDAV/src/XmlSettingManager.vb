Imports System.IO
Imports Valrador.Fs
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text

Public NotInheritable Class XmlSettingManager
	''' <summary>
	''' Its UTF-8 bytes (24 of them, counting the trailing space) are the fixed salt for key
	''' derivation in CreateCrypto.
	''' </summary>
	Private Const FormatName As String = "CarotDAV Encryption 1.0 "

	Private Const SettingFileName As String = "Setting.xml"
	Private Const FaviconFolderName As String = "Favicon"

	''' <summary>
	''' Set once by the shared constructor; true unless an "Installed.txt" file sits beside the
	''' entry assembly.
	''' </summary>
	Private Shared pIsPortable As Boolean
	Private Shared pSettingFolder As String = Nothing

	''' <summary>
	''' Decides where settings live before any member is used: beside the executable when portable,
	''' otherwise under the roaming ApplicationData folder, then the assembly's company, then the
	''' title.
	''' </summary>
	Shared Sub New()
		Dim thisAssembly As Assembly = Assembly.GetEntryAssembly()
		Dim assemblDir As String = Path.GetDirectoryName(thisAssembly.Location)

		If File.Exists(Path.Combine(assemblDir, "Installed.txt")) Then
			pIsPortable = False
		Else
			pIsPortable = True
		End If

		If pIsPortable Then
			pSettingFolder = assemblDir
		Else
			Dim applicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
			Dim company As String = "Sample Vendor"
			Dim title As String = "CarotDAV"
			' The company name falls back to the literal above when the entry assembly has no
			' AssemblyCompanyAttribute.
			Dim customattr As Object() = thisAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyCompanyAttribute), False)
			If (Not customattr Is Nothing) AndAlso (0 < customattr.Length) Then
				company = (CType(customattr(0), AssemblyCompanyAttribute)).Company
			End If
			pSettingFolder = String.Join(CStr(Path.DirectorySeparatorChar), New String() {applicationData, company, title})
		End If
	End Sub

	Private Sub New()

	End Sub

	Public Shared ReadOnly Property IsPortable() As Boolean
		Get
			Return pIsPortable
		End Get
	End Property

	Public Shared ReadOnly Property SettingFolder() As String
		Get
			Return pSettingFolder
		End Get
	End Property

	Public Shared ReadOnly Property FaviconFolder() As String
		Get
			Return Path.Combine(SettingFolder, FaviconFolderName)
		End Get
	End Property

	''' <summary>
	''' Both SaveSetting and LoadSetting derive the same key from the same password, because the
	''' salt and iteration count (1024) are constant.
	''' </summary>
	Private Shared Function CreateCrypto(ByVal password As String) As SymmetricAlgorithm
		Dim sa As SymmetricAlgorithm = Rijndael.Create()
		sa.Mode = CipherMode.CBC
		sa.Padding = PaddingMode.None
		sa.BlockSize = 128
		sa.KeySize = 256

		Dim salt As Byte() = Encoding.UTF8.GetBytes(XmlSettingManager.FormatName)
		Dim rfc2898 As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(password, salt, 1024)
		' KeySize 256 / 8 gives a 32-byte key. The next GetBytes call continues the same derived
		' stream, so the 16-byte IV (128 / 8) is different bytes from the key.
		sa.Key = rfc2898.GetBytes(CInt(sa.KeySize / 8))
		sa.IV = rfc2898.GetBytes(CInt(sa.BlockSize / 8))

		Return sa
	End Function


	''' <summary>
	''' Built lazily once and shared by every settings serializer.
	''' </summary>
	Private Shared attroverrides As XmlAttributeOverrides = Nothing
	''' <summary>
	''' Registers each type in FsManager.FsTypes as an allowed item of the ConnectionSettings array.
	''' This lets the serializer write and read the concrete connection classes rather than only
	''' their base type.
	''' </summary>
	Private Shared Function GetSerializerAttributes() As XmlAttributeOverrides
		If (attroverrides Is Nothing) Then
			Dim itemattrs As New XmlAttributes()
			For i As Integer = 0 To FsManager.FsTypes.Length - 1
				Dim item As New XmlArrayItemAttribute()
				item.Type = FsManager.FsTypes(i)
				itemattrs.XmlArrayItems.Add(item)
			Next

			attroverrides = New XmlAttributeOverrides()
			attroverrides.Add(GetType(WebDAVClientSetting), "ConnectionSettings", itemattrs)
		End If
		Return attroverrides
	End Function


	Public Shared Sub SaveSetting(ByVal setting As WebDAVClientSetting)
		Dim xmls As XmlSerializer = New XmlSerializer(GetType(WebDAVClientSetting), GetSerializerAttributes())
		Dim folder As String = SettingFolder
		If Not Directory.Exists(folder) Then
			Directory.CreateDirectory(folder)
		End If

		Dim filepath As String = Path.Combine(folder, XmlSettingManager.SettingFileName)
		InnerSaveSetting(filepath, xmls, setting)
	End Sub

	''' <summary>
	''' Serializes to bytes and then reloads them as an XmlDocument, so the tree can be edited
	''' before it is written.
	''' </summary>
	Private Shared Sub InnerSaveSetting(ByVal filepath As String, ByVal xmls As XmlSerializer, ByVal setting As WebDAVClientSetting)
		Dim data As Byte()
		Using ms As New MemoryStream()
			Using sw As New StreamWriter(ms)
				xmls.Serialize(sw, setting)
			End Using
			data = ms.ToArray()
		End Using

		Dim doc As XmlDocument = New XmlDocument()
		Using ms As MemoryStream = New MemoryStream(data)
			doc.Load(ms)
		End Using

		' Only the first ConnectionSettings element receives the preserved entries, thanks to Exit
		' For. These are the raw elements that LoadSetting could not map to a known type, so
		' saving writes them back unchanged.
		For Each node As XmlNode In doc.GetElementsByTagName("ConnectionSettings")
			For i As Integer = 0 To setting.UnsupportedConections.Count - 1
				node.AppendChild(doc.ImportNode(setting.UnsupportedConections(i), True))
			Next
			Exit For
		Next

		' Without a master password the file is written as plain XML. With one, ConnectionSettings
		' and LastConnectionSetting are each replaced by an EncryptedData element.
		If Not String.IsNullOrEmpty(setting.MasterPassword) Then
			Dim targets As New List(Of XmlElement)()
			For Each node As XmlNode In doc.GetElementsByTagName("ConnectionSettings")
				targets.Add(CType(node, XmlElement))
			Next

			For Each node As XmlNode In doc.GetElementsByTagName("LastConnectionSetting")
				targets.Add(CType(node, XmlElement))
			Next

			Dim sa As SymmetricAlgorithm = CreateCrypto(setting.MasterPassword)
			For index As Integer = 0 To targets.Count - 1
				Dim exml As EncryptedXml = New EncryptedXml(doc)
				Dim edata As EncryptedData = New EncryptedData()
				' XmlEncElementUrl marks the whole element as encrypted, not just its content,
				' matching the False argument to EncryptData. On load, ReplaceData puts the full
				' element back.
				edata.Type = EncryptedXml.XmlEncElementUrl
				edata.EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncAES256Url)
				' A fresh random IV for each element, so two identical elements do not produce the
				' same cipher value.
				sa.GenerateIV()
				edata.CipherData.CipherValue = exml.EncryptData(targets(index), sa, False)
				EncryptedXml.ReplaceElement(targets(index), edata, False)
			Next
		End If

		Using mstream As New MemoryStream()
			doc.Save(mstream)
			data = mstream.ToArray()
		End Using

		' FileMode.Create truncates any existing settings file.
		Using fs As New FileStream(filepath, FileMode.Create, FileAccess.Write)
			fs.Write(data, 0, data.Length)
		End Using
	End Sub


	Public Shared Function LoadSetting(ByVal masterpassword As String) As WebDAVClientSetting
		Dim xmls As XmlSerializer = New XmlSerializer(GetType(WebDAVClientSetting), GetSerializerAttributes())
		Dim uem As UnknownElementManager = New UnknownElementManager()
		' The handler fills uem while Deserialize runs inside InnerLoadSetting. That is why its
		' list is only read after that call.
		AddHandler xmls.UnknownElement, AddressOf uem.OnUnknownElement

		Dim folder As String = SettingFolder
		If Not Directory.Exists(folder) Then
			Directory.CreateDirectory(folder)
		End If

		Dim filepath As String = Path.Combine(folder, XmlSettingManager.SettingFileName)
		Dim setting As WebDAVClientSetting = InnerLoadSetting(filepath, xmls, masterpassword)
		' A missing settings file yields a default setting object instead of an error.
		If setting Is Nothing Then
			setting = New WebDAVClientSetting()
		End If

		Dim i As Integer = 0
		' Connections without a TargetUri are dropped. The index only advances when nothing was
		' removed, so neighbouring entries are not skipped.
		While i < setting.ConnectionSettings.Count
			If (setting.ConnectionSettings(i).TargetUri Is Nothing) Then
				setting.ConnectionSettings.RemoveAt(i)
			Else
				i += 1
			End If
		End While

		setting.UnsupportedConections = uem.UnsupportedConections

		Return setting
	End Function

	Private Class UnknownElementManager
		Public UnsupportedConections As List(Of XmlElement) = New List(Of XmlElement)()

		''' <summary>
		''' Keeps only unknown elements found where a ConnectionSetting was expected, such as
		''' entries of a type missing from FsTypes. Other unknown elements are ignored.
		''' </summary>
		Public Sub OnUnknownElement(ByVal sender As Object, ByVal e As XmlElementEventArgs)
			If e.ExpectedElements.Contains("ConnectionSetting") Then
				UnsupportedConections.Add(e.Element)
			End If
		End Sub
	End Class

	Private Shared Function InnerLoadSetting(ByVal filepath As String, ByVal xmls As XmlSerializer, ByVal masterpassword As String) As WebDAVClientSetting
		Dim data As Byte()
		Dim retval As WebDAVClientSetting = Nothing
		If Not File.Exists(filepath) Then Return Nothing

		Dim doc As XmlDocument = New XmlDocument()
		' With no resolver, loading the file fetches no external DTDs or entities.
		doc.XmlResolver = Nothing
		doc.Load(filepath)

		Dim list As XmlNodeList = doc.GetElementsByTagName("EncryptedData")
		If (0 < list.Count) Then
			' Encrypted content but no password raises MasterPasswordException(False). A wrong
			' password surfaces below as MasterPasswordException(True).
			If String.IsNullOrEmpty(masterpassword) Then
				Throw New MasterPasswordException(False)
			End If

			Dim sa As SymmetricAlgorithm = CreateCrypto(masterpassword)
			Try
				' GetElementsByTagName returns a live list. Each decrypted element leaves the
				' list, so the next encrypted one moves to index 0, and the loop runs once per
				' element counted at the start.
				For i As Integer = 0 To list.Count - 1
					Dim ed As EncryptedData = New EncryptedData()
					Dim exml As EncryptedXml = New EncryptedXml(doc)
					ed.LoadXml(CType(list(0), XmlElement))
					exml.ReplaceData(CType(list(0), XmlElement), exml.DecryptData(ed, sa))
				Next
			Catch ex As CryptographicException
				Throw New MasterPasswordException(True)
			Catch ex As XmlException
				' A wrong key can pass the padding check; the text it gives is no XML then.
				Throw New MasterPasswordException(True)
			End Try
		End If

		' The decrypted tree is written back to bytes so the XmlSerializer reads plain XML.
		Using mstream As New MemoryStream()
			doc.Save(mstream)
			data = mstream.ToArray()
		End Using

		Using ms As New MemoryStream(data)
			retval = CType(xmls.Deserialize(ms), WebDAVClientSetting)
		End Using
		' Keeping the password on the result means the next SaveSetting encrypts again with it.
		retval.MasterPassword = masterpassword

		Return retval
	End Function


	''' <summary>
	''' Serializing with the runtime type makes the root element carry the concrete class name, not
	''' ConnectionSettingBase.
	''' </summary>
	Public Shared Sub ExportSetting(ByVal connectionsetting As ConnectionSettingBase, ByVal filename As String)
		Dim t As Type = connectionsetting.GetType()
		Dim xmls As XmlSerializer = New XmlSerializer(t)
		Using ms As New MemoryStream()
			Using tw As New StreamWriter(ms)
				xmls.Serialize(tw, connectionsetting)
			End Using
			Using fs As New FileStream(filename, FileMode.Create, FileAccess.Write)
				Dim data As Byte() = ms.ToArray()
				fs.Write(data, 0, data.Length)
			End Using
		End Using
	End Sub

	Public Shared Function ImportSetting(ByVal filename As String) As ConnectionSettingBase
		Try
			' This first try handles files whose root is ConnectionSettingBase with a type marker.
			' Files written by ExportSetting fail here and fall through to the per-type attempts.
			Dim xmls As XmlSerializer = New XmlSerializer(GetType(ConnectionSettingBase), FsManager.FsTypes)
			Dim setting As ConnectionSettingBase
			Using tr As TextReader = New StreamReader(filename)
				setting = CType(xmls.Deserialize(tr), ConnectionSettingBase)
			End Using

			Return setting
		Catch ex As Exception
			' Each concrete type is tried in FsTypes order, and the first that deserializes wins.
			' If none fits, the bare Throw rethrows the original exception from the first attempt.
			For i As Integer = 0 To FsManager.FsTypes.Length - 1
				Try
					Dim xmls As XmlSerializer = New XmlSerializer(FsManager.FsTypes(i))
					Dim setting As ConnectionSettingBase
					Using tr As TextReader = New StreamReader(filename)
						setting = CType(xmls.Deserialize(tr), ConnectionSettingBase)
					End Using

					Return setting
				Catch ex2 As Exception
				End Try
			Next
			Throw
		End Try
	End Function

	Private Shared copySerializer As XmlSerializer = Nothing
	''' <summary>
	''' Makes a deep copy by an XML round trip through one lazily created serializer. The invariant
	''' culture keeps the written text independent of the current locale.
	''' </summary>
	Public Shared Function CopyConnectionSetting(ByVal cs As ConnectionSettingBase) As ConnectionSettingBase
		If copySerializer Is Nothing Then
			copySerializer = New XmlSerializer(GetType(ConnectionSettingBase), FsManager.FsTypes)
		End If
		Dim sb As StringBuilder = New StringBuilder()
		Using w As StringWriter = New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
			copySerializer.Serialize(w, cs)
		End Using
		Dim result As ConnectionSettingBase
		Using r As StringReader = New StringReader(sb.ToString())
			result = CType(copySerializer.Deserialize(r), ConnectionSettingBase)
		End Using
		Return result
	End Function

	''' <summary>
	''' Uses the same base-type-plus-FsTypes format as CopyConnectionSetting, but builds a new
	''' serializer on every call.
	''' </summary>
	Public Shared Function XmlSerializeConnectionSetting(ByVal cs As ConnectionSettingBase) As String
		Dim serializer As XmlSerializer = New XmlSerializer(GetType(ConnectionSettingBase), FsManager.FsTypes)
		Dim sb As StringBuilder = New StringBuilder()
		Using w As StringWriter = New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
			serializer.Serialize(w, cs)
		End Using
		Return sb.ToString()
	End Function
End Class

Imports System.Collections.Specialized
Imports System.Xml

''' <summary>
''' Builds the XML certificate for this machine and checks a certificate against the application
''' name, its dates, identifier format and the current machine's identifiers.
''' </summary>
Friend Class LicenseValidator
    Protected LicenseData As InstallationCodeChecker
    Protected ApplicationName As String
    Protected ProductKey As String
    Protected CustomDataStore As StringDictionary
    Protected DemoExpirationDays As Integer
    Protected SystemIdentifiers() As ISystemIdentifier
    Protected CurrentStatus As ValidationStatus
    Protected IsDemoPeriod As Boolean
    Protected DemoExpired As Boolean
    Protected SignatureValid As Boolean
    Protected HasInstallKey As Boolean
    ''' <summary>
    ''' When True, ValidateLicense reports any demo as expired whatever its date, and DemoDaysLeft
    ''' is left unchanged.
    ''' </summary>
    Protected DemoOverride As Boolean
    ''' <summary>
    ''' InstallationGuid and InstallationRuntimeKey are filled from UniqueInstallation by
    ''' ValidateLicense and read by RuntimeKey.
    ''' </summary>
    Protected InstallationGuid As String
    Protected InstallationRuntimeKey As String
    ''' <summary>
    ''' Set only while validating an unexpired demo; it keeps its earlier value otherwise.
    ''' </summary>
    Protected DemoDaysLeft As Integer

    ''' <summary>
    ''' LicenseCode is Nothing for a demo; the password is the key of the certificate's dates.
    ''' </summary>
    Public Sub New(ByVal LicenseCode As InstallationCodeChecker, ByVal AppName As String, ByVal Password As String)
        LicenseData = LicenseCode
        ApplicationName = AppName
        ProductKey = Password
        ' Starts with the four default identifiers; AddIdentifiers replaces this array.
        SystemIdentifiers = CreateDefaultIdentifiers()
    End Sub

    ''' <summary>
    ''' Builds the unsigned certificate for this system: a license when an installation code was
    ''' given, else a demo that runs to the end of the day DemoExpiration days from today.
    ''' </summary>
    Public Function MakeLicenseCert() As XmlDocument
        Dim xdoc As New XmlDocument
        Dim info As XmlElement = xdoc.CreateElement("LicenseInfo")
        xdoc.AppendChild(info)

        Dim appEle As XmlElement = xdoc.CreateElement("Application")
        appEle.AppendChild(xdoc.CreateElement("Name")).InnerText = ApplicationName
        info.AppendChild(appEle)

        ' Dates are encoded with ProductKey, so ValidateLicense must use the same password to
        ' decode them.
        info.AppendChild(xdoc.CreateElement("InstallationDate")).InnerText = LicenseDateCodec.EncodeDate(DateTime.Now, ProductKey)
        If LicenseData Is Nothing Then
            ' A demo is chosen by LicenseData being Nothing and gets no InstallKey. The expiry is
            ' midnight starting the day after the last demo day; for example, a DemoExpiration of
            ' 0 expires at the start of tomorrow.
            info.AppendChild(xdoc.CreateElement("ExpirationDate")).InnerText = LicenseDateCodec.EncodeDate(DateTime.Today.AddDays(DemoExpirationDays + 1), ProductKey)
        Else
            info.AppendChild(xdoc.CreateElement("InstallKey")).InnerText = LicenseData.Code
        End If

        ' Each identifier's Values is evaluated now, so the hardware is queried at certificate
        ' creation time.
        info.AppendChild(BuildIdentifiersXml(SystemIdentifiers, xdoc))

        'The RuntimeKey stays empty until a license server signs the certificate.
        Dim unique As XmlElement = xdoc.CreateElement("UniqueInstallation")
        ' A new GUID is made for every certificate.
        unique.AppendChild(xdoc.CreateElement("GUID")).InnerText = Guid.NewGuid.ToString
        unique.AppendChild(xdoc.CreateElement("RuntimeKey"))
        info.AppendChild(unique)

        ' Each entry becomes a CustomInformation element. ValidateLicense reads these back only
        ' when exactly one is present.
        If Not CustomDataStore Is Nothing Then
            For Each entry As DictionaryEntry In CustomDataStore
                Dim custEle As XmlElement = xdoc.CreateElement("CustomInformation")
                custEle.SetAttribute("Name", CStr(entry.Key))
                custEle.InnerText = CStr(entry.Value)
                info.AppendChild(custEle)
            Next
        End If

        Return xdoc
    End Function

    ''' <summary>
    ''' Writes one Identifier element per value, so an identifier with several values writes several
    ''' elements that share a Name. Identifiers whose Values is Nothing are skipped.
    ''' </summary>
    Public Shared Function BuildIdentifiersXml(ByVal sids() As ISystemIdentifier, ByVal xdoc As XmlDocument) As XmlElement
        Dim idEle As XmlElement = xdoc.CreateElement("SystemIdentifiers")
        For Each s As ISystemIdentifier In sids
            Dim sValues() As String = s.Values
            If Not (sValues Is Nothing) Then
                For Each ss As String In sValues
                    Dim tempEle As XmlElement = xdoc.CreateElement("Identifier")
                    Dim Ctr As XmlAttribute = xdoc.CreateAttribute("Name")
                    Ctr.Value = s.Name
                    tempEle.Attributes.Append(Ctr)
                    tempEle.AppendChild(xdoc.CreateTextNode(ss))
                    idEle.AppendChild(tempEle)
                Next
            End If
        Next
        Return idEle
    End Function

	''' <summary>
	''' Flattens the identifiers into name/value pairs in the same order and with the same skipping
	''' as BuildIdentifiersXml. The result is compared with the pairs read from a certificate.
	''' </summary>
	Public Shared Function FlattenIdentifiers(ByVal sids() As ISystemIdentifier) As SystemIdentifierInfo()
		Dim s As ISystemIdentifier
		Dim sids2 As New ArrayList
		For Each s In sids
			Dim sValues() As String = s.Values
			If Not (sValues Is Nothing) Then
				Dim ss As String
				For Each ss In sValues
					sids2.Add(New SystemIdentifierInfo(s.Name, ss))
				Next
			End If
		Next
		Return CType(sids2.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
	End Function

	''' <summary>
	''' Requires exactly one SystemIdentifiers element, otherwise it returns Nothing. An Identifier
	''' whose first attribute is not Name, or that has no text child (which throws and is caught),
	''' makes the whole result Nothing. No Identifier children give an empty array.
	''' </summary>
	Public Shared Function ReadIdentifiers(ByVal element As XmlElement) As SystemIdentifierInfo()
		Dim siInfo As New ArrayList
		Dim idList As XmlNodeList = element.GetElementsByTagName("SystemIdentifiers")
		If (idList Is Nothing OrElse idList.Count <> 1) Then Return Nothing
		Dim idElement As XmlElement = CType(idList.Item(0), XmlElement)
		idList = idElement.GetElementsByTagName("Identifier")
		Dim e As XmlNode
		For Each e In idList
			Try
				If e.Attributes.Item(0).Name = "Name" Then
					Dim idName As String = e.Attributes.Item(0).Value
					Dim idValue As String = e.FirstChild.Value
					siInfo.Add(New SystemIdentifierInfo(idName, idValue))
				Else
					Return Nothing
				End If
			Catch ex As Exception
				Return Nothing
			End Try
		Next
		Return CType(siInfo.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
	End Function

	''' <summary>
	''' For every current value, this scans the children of the first SystemIdentifiers element. The
	''' identifier name is added once per matching element, so names can repeat. The scan of a value
	''' stops at the first child without a Name attribute, and no matches return Nothing.
	''' </summary>
	Public Shared Function GetMatchingIdentifierNames(ByVal sids() As ISystemIdentifier, ByVal xdoc As XmlDocument) As String()
		Dim sValuesList As New ArrayList
		Dim strValues As XmlAttribute
		Dim s As ISystemIdentifier
		Dim sValues() As String
		Dim ss As String
		Dim idList As XmlNodeList = xdoc.GetElementsByTagName("SystemIdentifiers")
		If Not (idList Is Nothing) Then
			Dim idLabel As XmlNodeList = idList.Item(0).ChildNodes
			For Each s In sids
				sValues = s.Values
				If Not (sValues Is Nothing) Then
					For Each ss In sValues
						Dim n As XmlNode
						For Each n In idLabel
							strValues = n.Attributes("Name")
							If (strValues Is Nothing) Then
								Exit For
							End If
							If (s.Name = strValues.Value) Then
								Dim tValue As XmlText = CType(n.ChildNodes(0), XmlText)
								If (tValue.Value = ss) Then
									sValuesList.Add(s.Name)
								End If
							End If
						Next n
					Next ss
				End If
			Next s
			If (sValuesList.Count = 0) Then Return Nothing
			Return CType(sValuesList.ToArray(GetType(String)), String())
		End If
	End Function

	''' <summary>
	''' Fixed order: machine name, NIC addresses, root volume, BIOS serial.
	''' </summary>
	Public Shared Function CreateDefaultIdentifiers() As ISystemIdentifier()
		Dim ids(3) As ISystemIdentifier
		ids(0) = New MachineNameIdentifier
		ids(1) = New NicMacIdentifier
		ids(2) = New RootVolumeIdentifier
		ids(3) = New BiosSerialIdentifier
		Return ids
	End Function

	Public Property CustomData As StringDictionary
        Get
            Return CustomDataStore
        End Get
        Set
            CustomDataStore = Value
        End Set
    End Property

	Public Property DemoExpiration As Integer
        Get
            Return DemoExpirationDays
        End Get
        Set
            DemoExpirationDays = Value
        End Set
    End Property

    ''' <summary>
    ''' The whole array is replaced by the defaults followed by Values, so a second call drops the
    ''' first call's extras; for example, two extras give six entries. Nothing leaves the array as
    ''' it is.
    ''' </summary>
    Public Sub AddIdentifiers(ByVal Values() As ISystemIdentifier)
        If Values Is Nothing Then Return

        Dim defaultIds() As ISystemIdentifier = CreateDefaultIdentifiers()

        ReDim SystemIdentifiers(Values.Length + defaultIds.Length - 1)
        defaultIds.CopyTo(SystemIdentifiers, 0)
        Values.CopyTo(SystemIdentifiers, defaultIds.Length)
    End Sub

	Public ReadOnly Property Status As ValidationStatus
        Get
            Return CurrentStatus
        End Get
    End Property

    Public ReadOnly Property IsDemo() As Boolean
        Get
            Return IsDemoPeriod
        End Get
    End Property

    Public ReadOnly Property IsDemoExpired() As Boolean
        Get
            Return DemoExpired
        End Get
    End Property

    Public ReadOnly Property IsSignatureValid() As Boolean
        Get
            Return SignatureValid
        End Get
    End Property

	Public ReadOnly Property RuntimeKey() As String
        Get
            ' A key exists only after a Success or TempSuccess validation.
            If CurrentStatus <> ValidationStatus.Success AndAlso CurrentStatus <> ValidationStatus.TempSuccess Then Return Nothing
            ' A certificate that carries a RuntimeKey gives "S,guid,key" with the stored values.
            If (Not InstallationRuntimeKey = "") Then Return "S," & InstallationGuid & "," & InstallationRuntimeKey
            Dim g As Guid
            g = Guid.NewGuid
            ' Otherwise a "D" key is built around a new GUID on every read, so two reads differ.
            ' Its mac part is the GUID text encrypted under the key derived from ProductKey, then
            ' Base64 encoded.
            Dim macString As String = Convert.ToBase64String(CryptoUtilities.fs(g.ToByteArray, CryptoUtilities.DeriveKeyBytes(ProductKey)))
            Return "D," & g.ToString & "," & macString
        End Get
    End Property

    Public ReadOnly Property DemoDaysRemaining As Integer
        Get
            Return DemoDaysLeft
        End Get
    End Property

	''' <summary>
	''' Returns the text of the first matching descendant at any depth. It returns Nothing when the
	''' element is missing, when element itself is Nothing, when the element has no child, or when
	''' its first child is not text; each of these either hits the count check or throws and is
	''' caught.
	''' </summary>
	Protected Shared Function GetElementText(ByVal element As XmlElement, ByVal elementName As String) As String
		Try
			Dim eList As XmlNodeList = element.GetElementsByTagName(elementName)
			If eList Is Nothing Or eList.Count = 0 Then Return Nothing
			Dim xt As XmlText = CType(CType(eList.Item(0), XmlElement).FirstChild, XmlText)
			Return xt.Value
		Catch
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Resets the flags, then picks the element to read from. A valid signature gives the signed
	''' copy. A missing signature gives the first LicenseInfo in the document. It then checks, in
	''' order, the application, the install key, the dates, the identifier format, the machine match
	''' (skipped when bypassKey is set), the installation data and the custom data. The Exit
	''' Function paths return Nothing with CurrentStatus explaining why.
	''' </summary>
	Protected Friend Function ValidateLicense(ByVal xd As XmlDocument, ByVal license As String, ByVal bypassKey As Boolean) As XmlElement
		CurrentStatus = ValidationStatus.Success
		IsDemoPeriod = False
		DemoExpired = False
		SignatureValid = False

		Dim e4 As XmlElement

		Select Case SignatureVerifier.VerifyLicenseSignature(license, xd, e4)
			Case SignatureVerifier.VerificationResult.InvalidSignature
				CurrentStatus = ValidationStatus.SignatureVerificationError
			Case SignatureVerifier.VerificationResult.MissingSignature
				Try
					e4 = CType(xd.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
				Catch ex As Exception
					CurrentStatus = ValidationStatus.InvalidCertificate
					Return Nothing
				End Try
			Case SignatureVerifier.VerificationResult.Success
				SignatureValid = True
		End Select

		Try
			'Determine application name
			Dim appEle As XmlElement = CType(e4.GetElementsByTagName("Application").Item(0), XmlElement)
			Dim suStr As String = GetElementText(appEle, "Name")

			' The comparison is exact and case-sensitive; a missing Name gives Nothing, which
			' differs from any non-empty ApplicationName.
			If (suStr <> ApplicationName) Then
				CurrentStatus = ValidationStatus.MissingOrIncorrectApplication
				Return Nothing
			End If
		Catch exapp As Exception
			CurrentStatus = ValidationStatus.MissingOrIncorrectApplication
			Return Nothing
		End Try

		'From here on in, we can get a better idea why the license is invalid
        Dim installEle As XmlElement
        Try
            ' Whether InstallKey is present decides between a full license and a demo below.
            Dim id As XmlNodeList = e4.GetElementsByTagName("InstallKey")

            If Not id Is Nothing AndAlso id.Count > 0 Then
                installEle = CType(id.Item(0), XmlElement)
            End If
        Catch
        End Try

		Try
            Dim expDateString As String = GetElementText(e4, "ExpirationDate")
            ' The cases are: no expiry with a key is a full license; no expiry without a key is
            ' invalid; an expiry without a key is a demo; an expiry with a key is not a demo, and
            ' its date is ignored. A Nothing string also equals "" here.
            If expDateString = "" Then
                If (Not installEle Is Nothing) Then
                    'Nothing here.
                Else
                    CurrentStatus = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
            Else
                If installEle Is Nothing Then IsDemoPeriod = True
            End If

            Dim instDateString As String = GetElementText(e4, "InstallationDate")
            If instDateString Is Nothing Then
                CurrentStatus = ValidationStatus.InvalidCertificate
                Return Nothing
            End If

            Dim instDate As DateTime = LicenseDateCodec.DecodeDate(instDateString, ProductKey)

            ' A one-day tolerance allows for clock differences between the issuing machine and
            ' this one.
            If (instDate > DateTime.Now().AddDays(1)) Then
                'No installation date more than 1 day into the future!
                CurrentStatus = ValidationStatus.InvalidCertificate
                Exit Function
            End If

            If IsDemoPeriod Then
				Dim expDate As DateTime
				expDate = LicenseDateCodec.DecodeDate(expDateString, ProductKey)
                'If system clock is past demo expiration, flag it
                If DateTime.Now > expDate OrElse DemoOverride Then
                    CurrentStatus = ValidationStatus.DemoExpired
                    DemoExpired = True
                    Exit Function
                End If
                If (DemoOverride = False) Then
                    ' Days truncates; for example, 2 days and 20 hours left gives 2.
                    DemoDaysLeft = expDate.Subtract(DateTime.Now()).Days
                End If
            End If

            Dim ids() As SystemIdentifierInfo = ReadIdentifiers(e4)

            For Each currentID As SystemIdentifierInfo In ids
                ' The pattern allows word characters plus '/', '=' and '+', which covers the
                ' Base64 hash values the identifiers produce.
                Dim chr As New System.Text.RegularExpressions.Regex("^(\w|[/=\+])+$")
                If currentID.Value.Length > 64 OrElse currentID.Name.Length > 50 Then
                    'Values may not exceed 64 characters, names 50 characters.
                    CurrentStatus = ValidationStatus.InvalidCertificate
                    Exit Function
                End If
                If Not chr.IsMatch(currentID.Name) OrElse Not chr.IsMatch(currentID.Value) Then
                    'Must be only characters or numbers in the ID.
                    CurrentStatus = ValidationStatus.InvalidCertificate
                    Exit Function
                End If
            Next

            If Not bypassKey Then
				Dim curID() As SystemIdentifierInfo = FlattenIdentifiers(SystemIdentifiers)
                ' A failed match leaves the rest unread, so InstallationGuid and
                ' InstallationRuntimeKey keep their earlier values.
                If Not Ralnorix.MachineLicense.SystemMatch.CheckInstallationMatch(ApplicationName, curID, ids) Then
                    'System doesn't match -- invalid license
                    CurrentStatus = ValidationStatus.IncorrectSystem
                    Exit Function
                End If
            End If

            ' If UniqueInstallation is missing, lic is Nothing and both reads below return
            ' Nothing. RuntimeKey then treats the missing key as empty and builds a "D" key.
            Dim lic As XmlElement = CType(e4.GetElementsByTagName("UniqueInstallation").Item(0), XmlElement)

            InstallationGuid = GetElementText(lic, "GUID")
			InstallationRuntimeKey = GetElementText(lic, "RuntimeKey")

            Dim custInfo As XmlNodeList = e4.GetElementsByTagName("CustomInformation")
            ' Custom data is copied only when exactly one CustomInformation element exists. A key
            ' that is already in CustomDataStore keeps its existing value.
            If custInfo IsNot Nothing AndAlso custInfo.Count = 1 Then
            	For Each ele As XmlElement In custInfo
                Dim keyName As String = ele.Attributes("Name").Value
				Dim value As String = ele.FirstChild.Value
                If CustomDataStore Is Nothing Then
                    CustomDataStore = New System.Collections.Specialized.StringDictionary
                End If
                If (CustomDataStore.ContainsKey(keyName) = False) Then
                    CustomDataStore.Add(keyName, value)
                End If
	Next
    End If

            Return e4

		Catch ex2 As Exception
			' Any unexpected failure, such as a date that does not decode, is reported as
			' InvalidCertificate.
			CurrentStatus = ValidationStatus.InvalidCertificate
			Return Nothing
		End Try
	End Function

End Class

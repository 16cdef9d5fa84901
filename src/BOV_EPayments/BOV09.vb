' Builds a pain.001.001.09 credit-transfer file from the XML payment data the host supplies, and
' gives the host the plugin's identity, menu and settings. Settings are held by the host: every
' read and write goes through the SettingsAction event via RaiseSettingAction, and the working
' copy is kept in _Settings as a clsPluginSettings. EditSettings loads that copy and lets a
' PropertyGridSettings handler edit it. It then either stores the copy back or drops it.
' GenerateEPaymentFile loads settings and checks the header BIC against one fixed value. It then
' maps the Header and each Line element into a single payment block, saves it, and records the
' written file in EPaymentFile.
Imports System.IO
Imports J2.J2Errors
Imports J2.StringExtensions
Imports J2BasePI
Imports J2BasePI.App_Library
Imports J2BasePI.PluginSettingsEventArgs
Imports J2SEPA.BOV
Imports System.Xml.Linq
Imports System.Reflection
Imports J2.AssemblyExtensions

Namespace BOV_EPayments

    Public Class BOV09
        Implements IBSPI.iEPayments
        Implements J2BasePI.iJ2BasePI
        Implements J2BasePI.iJ2BaseSettingsPI

#Region "iJ2BasePI"

        ''' <summary>
        ''' Nothing means not yet read. SetSettings resets both caches to Nothing after a save.
        ''' </summary>
        Private _SortOrder As Byte? = Nothing
        Private _Enabled As Boolean? = Nothing

        ''' <summary>
        ''' Sort order in which the Service Providers will appear in the menu list
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
            Get
                ' The value is read from the host and cached until SetSettings saves new values.
                If Not _SortOrder.HasValue Then
                    Dim mySettings As clsPluginSettings = Nothing
                    ' The settings are stored under the name "General", which GetSettings and
                    ' SetSettings also use. The GetSetting request is answered by the handler
                    ' filling in SettingValue.
                    Dim args = New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
                    RaiseSettingAction(args)
                    If args.SettingValue IsNot Nothing Then
                        mySettings = clsPluginSettings.DeserializeFromXML(args.SettingValue)
                    End If
                    If mySettings Is Nothing Then
                        ' A handler that leaves SettingValue empty lands here, because mySettings
                        ' is still Nothing.
                        Throw New Exception("Settings values could not be deserialized!")
                    End If
                    Me._SortOrder = mySettings.SortOrder
                End If
                Return Me._SortOrder.Value
            End Get
        End Property


        ''' <summary>
        ''' Is the Service Provider Enabled/Disabled
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
            Get
                ' Same caching as SortOrder. The first read throws if the host returns no
                ' settings.
                If Not Me._Enabled.HasValue Then
                    Dim mySettings As clsPluginSettings = Nothing
                    Dim args = New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
                    RaiseSettingAction(args)
                    If args.SettingValue IsNot Nothing Then
                        mySettings = clsPluginSettings.DeserializeFromXML(args.SettingValue)
                    End If
                    If mySettings Is Nothing Then
                        Throw New Exception("Settings values could not be deserialized!")
                    End If
                    Me._Enabled = mySettings.Enabled
                End If

                Return Me._Enabled.Value
            End Get
        End Property

        ''' <summary>
        ''' Author of Plugin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
            Get
                Return ("NORVORA Limited")
            End Get
        End Property

        ''' <summary>
        ''' Copyright string
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
            Get
                Return ("© NORVORA Limited")
            End Get
        End Property

        ''' <summary>
        ''' Description of Plugin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
            Get
                Return ("Generates the BOV SEPA E-Payment file (Pain.001.001.09).")
            End Get
        End Property

        ''' <summary>
        ''' Descriptive name for plugin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
            Get
                Return ("BOV SEPA E-Payment (Pain.001.001.09).")
            End Get
        End Property

        ''' <summary>
        ''' Date of DLL plugin file
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
            Get
                Return (Assembly.GetExecutingAssembly.LastWriteTime())
            End Get
        End Property

        ''' <summary>
        ''' Version of DLL plugin file
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
            Get
                Return (Assembly.GetExecutingAssembly.AssemblyVersion())
            End Get
        End Property


        ''' <summary>
        ''' DLL Filename
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
            Get
                Return New FileInfo(Assembly.GetExecutingAssembly.Location).FullName
            End Get
        End Property


        ''' <summary>
        ''' Built on first access and reused after that, so the menu and its handler are created
        ''' only once per instance.
        ''' </summary>
        Dim _ContextMenuStrip As ContextMenuStrip = Nothing

        ''' <summary>
        ''' Plugin Context Menu
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
            Get
                If _ContextMenuStrip Is Nothing Then
                    _ContextMenuStrip = New ContextMenuStrip
                    ' The only menu item; choosing it runs EditSettings.
                    _ContextMenuStrip.Items.Add("Settings", Nothing, AddressOf EditSettings)
                End If
                Return (_ContextMenuStrip)
            End Get
        End Property


        ''' <summary>
        ''' Plugin Tooltip Text
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
            Get
                Return (AboutFullName)
            End Get
        End Property


        ''' <summary>
        ''' Plugin Guid
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
            Get
                ' A fixed identifier, parsed again on each read, so every instance reports the
                ' same UID.
                Return (Guid.Parse("822eba67-3425-4904-94bb-9e56e024087d"))
            End Get
        End Property


        ''' <summary>
        ''' Plugin Logo image
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Logo As Image Implements iJ2BasePI.Logo
            Get
                Return My.Resources.BOV_Pain09
            End Get
        End Property


        ''' <summary>
        ''' Plugin Name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Name As String Implements iJ2BasePI.Name
            Get
                Return (AboutFullName)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Working copy of the settings, loaded lazily by GetSettings. EditSettings clears it on
        ''' cancel, which forces the next use to fetch it from the host again.
        ''' </summary>
        Friend _Settings As clsPluginSettings = Nothing
        Private Sub SetSettings()
            ' set back values
            If _Settings IsNot Nothing Then
                ' The arguments are switched to SetSetting before raising, so the host receives a
                ' store request carrying the serialized settings.
                Dim args = New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
                args.SettingValue = _Settings.SerializeToXML
                args.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSetting
                RaiseSettingAction(args)
                ' Clearing the caches makes the next SortOrder or Enabled read ask the host again,
                ' so those properties reflect the values just stored.
                _SortOrder = Nothing
                _Enabled = Nothing
            End If
        End Sub

        Public Sub EditSettings() Implements iJ2BasePI.EditSettings
            GetSettings()

            ' Cancel starts as True, so the edit is kept only if a PropertyGridSettings handler
            ' explicitly sets it to False. With no handler attached, the edit always counts as
            ' cancelled.
            Dim args = New System.ComponentModel.CancelEventArgs() With {.Cancel = True}
            RaiseEvent PropertyGridSettings(_Settings, args)
            If args.Cancel = False Then
                SetSettings()
            Else
                ' Dropping the object discards any changes the grid already made to it, because
                ' the next GetSettings reloads the stored values.
                _Settings = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Does nothing once _Settings is set. Otherwise it asks the host, and throws when the host
        ''' returns no value.
        ''' </summary>
        Private Sub GetSettings()
            ' get values
            If _Settings Is Nothing Then
                Dim args = New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
                RaiseSettingAction(args)
                If args.SettingValue IsNot Nothing Then
                    _Settings = clsPluginSettings.DeserializeFromXML(args.SettingValue)
                Else
                    Throw New Exception("Could not get Settigns for this Plugin!")
                End If

            End If
        End Sub


        Public Event PropertyGridSettings(ByVal obj As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements iJ2BasePI.PropertyGridSettings

        Public Event SettingsAction(ByVal sender As J2BasePI.iJ2BasePI, ByVal e As J2BasePI.PluginSettingsEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
        Public Property enuSettingsType As enumPluginSettingsType = Nothing Implements iJ2BaseSettingsPI.enuSettingsType

        ''' <summary>
        ''' Has no getter body or backing assignment in this class.
        ''' </summary>
        Private ReadOnly Property SettingsO As Object

        Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

        ''' <summary>
        ''' e is passed ByRef so the handler's SettingValue reaches the caller. The check on the
        ''' event's backing delegate turns a missing subscriber into an exception rather than
        ''' silently doing nothing.
        ''' </summary>
        Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
            If SettingsActionEvent IsNot Nothing Then
                RaiseEvent SettingsAction(Me, e)
            Else
                Throw New Exception("Event 'SettingsAction' is not handled!")
            End If
        End Sub
        Public Property PaymentData As XElement Implements IBSPI.iEPayments.PaymentData

        Private _EPaymentFile As System.IO.FileInfo = Nothing
        Public ReadOnly Property EPaymentFile As System.IO.FileInfo Implements IBSPI.iEPayments.EPaymentFile
            Get
                Return (_EPaymentFile)
            End Get
        End Property

        ''' <summary>
        ''' Reads from the plugin settings, not from the payment data header. The Header's own IBAN
        ''' is the one written into the file.
        ''' </summary>
        Public ReadOnly Property IBAN As String Implements IBSPI.iEPayments.IBAN
            Get
                GetSettings()
                Return (_Settings.IBANNumber)
            End Get
        End Property

        Public ReadOnly Property BIC As String Implements IBSPI.iEPayments.BIC
            Get
                GetSettings()
                Return (_Settings.BICCode)
            End Get
        End Property

        ''' <summary>
        ''' Returns True when the file was saved. It also returns True, writing nothing and leaving
        ''' EPaymentFile unchanged, when PaymentData is Nothing. A BIC mismatch or missing data
        ''' throws instead of returning False.
        ''' </summary>
        Public Function GenerateEPaymentFile() As Boolean Implements IBSPI.iEPayments.GenerateEPaymentFile

            Trace.WriteLine("Initializing Pain.001.001.09", "BOV SEPA File")
            Dim blnError As Boolean = False

            GetSettings()

            ' create SEPA format
            Dim sepaDoc = New CstmrCdtTrfInitn09() With {.MsgId = Guid.NewGuid.ToString("N")}

            If PaymentData IsNot Nothing Then

                ' Single throws if there is no Header, or if the Header holds zero or more than
                ' one BIC descendant. The same holds for each Single lookup that follows.
                Dim strBIC As String = PaymentData.Descendants("Header").Single().Descendants("BIC").Single().Value
                If strBIC IsNot Nothing AndAlso strBIC.Equals("VALLMTMT") Then
                    sepaDoc.Nm = PaymentData.Descendants("Header").Single().Descendants("Nm").Single().Value

                    Trace.WriteLine("PmtInf ...", "BOV SEPA File")
                    Dim pmtInf As New PmtInf09
                    ' PmtInfList is still empty at this point, so the id is "1 (" followed by the
                    ' current tick count and ")". The tick count makes repeated runs produce
                    ' different ids.
                    pmtInf.PmtInfId = String.Format("{0} ({1})", (sepaDoc.PmtInfList.Count + 1).ToString, Now.Ticks.ToString.Trim())
                    pmtInf.BtchBookg = _Settings.BatchBooking
                    ' CDate parses with the current culture, so the header date text must match
                    ' that culture's date format.
                    pmtInf.ReqdExctnDt = CDate(PaymentData.Descendants("Header").Single().Elements("ReqdExctnDt").Single().Value)
                    pmtInf.Nm = PaymentData.Descendants("Header").Single().Descendants("Nm").Single().Value
                    pmtInf.IBAN = PaymentData.Descendants("Header").Single().Descendants("IBAN").Single().Value
                    pmtInf.BIC = strBIC

                    Trace.WriteLine("Address...", "BOV SEPA File")
                    Dim strAdr As String = CStr(PaymentData.Descendants("Header").Single().Descendants("AdrLine").Single())
                    Trace.WriteLine(String.Format("Address: {0}", strAdr), "BOV SEPA File")
                    ' Each address line becomes one element. The later Replace of line feeds
                    ' removes any that remain after splitting.
                    Dim straddress() As String = strAdr.Split(Environment.NewLine)
                    If straddress.Any AndAlso Not straddress(0).IsNullOrEmpty Then
                        ' The lines are joined with commas, padded to at least 40 characters, cut
                        ' to 70, and then trimmed. For example, "Main St" and "Town" become "Main
                        ' St,Town", because the padding spaces are trimmed off again.
                        strAdr = String.Join(",", straddress).PadRight(40, Chr(32)).Left(70).Trim.Replace(vbLf, "")
                        Trace.WriteLine(String.Format("Address (string): {0}", strAdr), "BOV SEPA File")
                        pmtInf.AdrLine1 = strAdr

                    End If
                    Dim cdtTrfTxInf As CdtTrfTxInf09

                    ' Create the Transaction information
                    Trace.WriteLine("PaymentData ...", "BOV SEPA File")

                    ' Every Line element anywhere under PaymentData becomes one transaction in the
                    ' single payment block.
                    For Each Line As XElement In PaymentData.Descendants("Line")
                        cdtTrfTxInf = New CdtTrfTxInf09
                        cdtTrfTxInf.InstrId = Line.Descendants("InstrId").Single().Value.Replace(" ", "")
                        ' Each transaction gets a fresh 32-hex-digit GUID, so end-to-end ids are
                        ' not stable across runs.
                        cdtTrfTxInf.EndToEndId = Guid.NewGuid.ToString("N")
                        ' CDec is culture-sensitive in the same way as CDate above, so the decimal
                        ' separator must suit the current culture.
                        cdtTrfTxInf.InstdAmt = CDec(Line.Descendants("InstdAmt").Single().Value)
                        cdtTrfTxInf.BIC = Line.Descendants("BIC").Single().Value

                        Trace.WriteLine(String.Format("Processing {0} ...", Line.Descendants("Nm").Single().Value), "BOV SEPA File")

                        cdtTrfTxInf.Nm = Line.Descendants("Nm").Single().Value

                        cdtTrfTxInf.Adr_TwnNm = Line.Descendants("Adr_TwnNm").DefaultIfEmpty(<Adr_TwnNm></Adr_TwnNm>).Value
                        If cdtTrfTxInf.Adr_TwnNm.IsNullOrEmpty Then
                            Throw New myAppException("Town Name is blank!")
                        End If

                        cdtTrfTxInf.Adr_Ctry = Line.Descendants("Adr_Ctry").DefaultIfEmpty(<Adr_Ctry></Adr_Ctry>).Value
                        If cdtTrfTxInf.Adr_Ctry.IsNullOrEmpty Then
                            Throw New myAppException("Country is blank!")
                        End If

                        cdtTrfTxInf.IBAN = Line.Descendants("IBAN").Single().Value
                        ' Every transaction gets the same fixed purpose code.
                        cdtTrfTxInf.PurposeCategory = CdtTrfTxInf09.enumPurposeCategoryCodes.SALA
                        ' The text comes from the document-wide Reference, not from the Line, so
                        ' every transaction carries the same text. With no Reference or no Ref,
                        ' the default elements make the value "??". More than one Reference makes
                        ' Single throw.
                        cdtTrfTxInf.Ustrd = PaymentData.Descendants("Reference").DefaultIfEmpty(<Reference></Reference>).Single().Descendants("Ref").DefaultIfEmpty(<Ref>??</Ref>).Single().Value

                        pmtInf.CdtTrfTxInfList.Add(cdtTrfTxInf)
                    Next

                    Trace.WriteLine("PmtInfList ...", "BOV SEPA File")

                    sepaDoc.PmtInfList.Add(pmtInf)

                    Trace.WriteLine("Finalizing ...", "BOV SEPA File")

                    ' The same settings value fills both the subscriber id and the initiating
                    ' party id.
                    sepaDoc.SubscriberID = _Settings.SubscriberID

                    sepaDoc.GrpHdr_InitgPty_Id_OrgID_Othr_ID = _Settings.SubscriberID
                    Trace.WriteLine(String.Format("Saving to '{0}'...", Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)), "BOV SEPA File")

                    ' Environment variables in the configured path are expanded, so "%TEMP%\out"
                    ' becomes the real temp folder path.
                    sepaDoc.DestinationDirectoryPath = Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)

                    ' Save the file
                    blnError = Not sepaDoc.SaveFile
                    ' FilePath is read only after a successful save. A failed save clears
                    ' EPaymentFile to Nothing.
                    _EPaymentFile = If(blnError, Nothing, New IO.FileInfo(sepaDoc.FilePath))
                Else
                    ' Setting the flag has no effect on the return value, because the throw below
                    ' leaves the method first.
                    blnError = True
                    Trace.WriteLine("Error : Invalid BIC!", "BOV SEPA File")
                    Throw New myAppException("The BIC '{0}' provided is invalid for BOV".FormatWith(strBIC))
                End If
            End If

            Trace.WriteLine(String.Format("Ready with {0}.", IIf(blnError, "Errors", "No Errors")), "BOV SEPA File")
            Return (Not blnError)

        End Function

        ''' <summary>
        ''' No work happens at initialization. Settings are fetched from the host on first use
        ''' instead.
        ''' </summary>
        Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

        End Sub

    End Class

End Namespace

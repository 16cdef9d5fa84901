' Builds a SEPA credit-transfer file from the payment XML placed in PaymentData, and keeps its
' configuration with the host by raising SettingsAction events. Settings travel as one XML string:
' GetSettings asks the host for the "General" setting once and caches it in _Settings,
' EditSettings shows it through PropertyGridSettings, and SetSettings writes it back and clears
' the SortOrder and Enabled caches. GenerateEPaymentFile reads the Header and each Line element,
' puts one transaction per line into a single payment block, saves through the J2SEPA file object,
' and records the saved path in EPaymentFile. clsPluginSettings holds the editable values and
' their XML round trip.
Imports IBSPI
Imports J2BasePI
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports J2SEPA
Imports System.Xml.Linq
Imports J2.StringExtensions
Imports J2.AssemblyExtensions
Imports J2.ComparableExtensions
Imports System.Xml
Imports System.Diagnostics

Namespace BOV_EPayments
    ''' <summary>
    ''' The host must handle SettingsAction before any settings-backed member (IBAN, BIC, SortOrder,
    ''' Enabled, GenerateEPaymentFile) is used, because every settings read goes through
    ''' RaiseSettingAction.
    ''' </summary>
    Public Class BOV
        Implements iEPayments, iJ2BasePI, J2BasePI.iJ2BaseSettingsPI, IBSPI.IIBSPI
#Region "Plugin Settings. interface and class"

        Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = J2BasePI.App_Library.enumPluginSettingsType.standalone Implements iJ2BaseSettingsPI.enuSettingsType

        Private ReadOnly Property SettingsO As Object
            Get
                Return _SettingsO
            End Get
        End Property

        Private _SettingsO As Object

        Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

        Friend _Settings As clsPluginSettings = Nothing

        ''' <summary>
        ''' All settings reads and writes pass through here; the handler fills e.SettingValue for
        ''' the caller to read afterwards, and with no handler attached this throws instead of
        ''' returning an unanswered request.
        ''' </summary>
        Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
            If SettingsActionEvent IsNot Nothing Then
                RaiseEvent SettingsAction(Me, e)
            Else
                Throw New Exception("Event 'SettingsAction' is not handled!")
            End If
        End Sub

        Public Sub EditSettings() Implements iJ2BasePI.EditSettings
            GetSettings()
            ' Cancel starts as True, so settings are saved only when a PropertyGridSettings
            ' handler sets it to False; otherwise the cache is dropped, grid edits are discarded,
            ' and the next GetSettings reloads from the host.
            Dim e = New System.ComponentModel.CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(_Settings, e)
            If e.Cancel = False Then
                SetSettings()
            Else
                _Settings = Nothing
            End If
        End Sub

        Private Sub GetSettings()
            ' The host is asked only while the cache is empty; a reply with no value throws, while
            ' an empty string reaches DeserializeFromXML and yields default settings.
            If _Settings Is Nothing Then

                Dim e = New PluginSettingsEventArgs With {
                .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting,
                .Plugin = Me,
                .SettingName = "General"
            }
                RaiseSettingAction(e)

                If e.SettingValue IsNot Nothing Then
                    _Settings = clsPluginSettings.DeserializeFromXML(e.SettingValue)
                Else
                    Throw New Exception("Could not get Settigns for this Plugin!")
                End If

            End If
        End Sub

        Private Sub SetSettings()
            If _Settings IsNot Nothing Then

                Dim e = New PluginSettingsEventArgs With {
                .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting,
                .Plugin = Me,
                .SettingName = "General"
            }

                e.SettingValue = _Settings.SerializeToXML
                ' The action is switched to SetSetting only after the serialized XML is attached,
                ' so the host receives the value to store.
                e.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSetting
                RaiseSettingAction(e)
                ' Clearing these caches makes SortOrder and Enabled ask the host again on their
                ' next read, so they reflect the values just saved.
                _SortOrder = Nothing
                _Enabled = Nothing

            End If
        End Sub

#End Region

#Region "Events"

        Public Event PropertyGridSettings As System.ComponentModel.CancelEventHandler Implements iJ2BasePI.PropertyGridSettings
        Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BasePI.SettingsAction

#End Region

#Region "Vars"
        Private _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing
        Private _Enabled As Boolean? = Nothing
        Private _SortOrder As Byte? = Nothing
#End Region

        ''' <summary>
        ''' Stays Nothing until a save succeeds; GenerateEPaymentFile sets the backing field
        ''' directly.
        ''' </summary>
        Public ReadOnly Property EPaymentFile As IO.FileInfo = Nothing Implements iEPayments.EPaymentFile
        Public Property PaymentData As XElement Implements iEPayments.PaymentData
        Public ReadOnly Property IBAN As String Implements iEPayments.IBAN
            Get
                ' Calling GetSettings here lets IBAN be read before any other member has loaded
                ' the settings.
                GetSettings()
                Return _Settings.IBANNumber
            End Get
        End Property

        Public ReadOnly Property BIC As String Implements iEPayments.BIC
            Get
                GetSettings()
                Return _Settings.BICCode
            End Get
        End Property

        ''' <summary>
        ''' Returns True when nothing failed; if PaymentData is Nothing no file is built and True is
        ''' still returned with EPaymentFile unchanged, and a header BIC other than VALLMTMT throws
        ''' instead of returning False.
        ''' </summary>
        Public Function GenerateEPaymentFile() As Boolean Implements iEPayments.GenerateEPaymentFile
            Trace.WriteLine("Initializing", "BOV SEPA File")
            Trace.WriteLine("File version: Pain.001.001.03", "BOV SEPA File")


            Dim _bErrorsEncountered As Boolean = False

            ' Settings are loaded first because batch booking, subscriber id and destination
            ' folder all come from them; a missing setting throws here before any file object
            ' exists.
            GetSettings()


            'Instanciate a file
            Dim mySEPAFile As New J2SEPA.BOV.CstmrCdtTrfInitn

            'Reset MSGID
            mySEPAFile.MsgId = Guid.NewGuid.ToString("N")

            'Get Payment Vendor 
            If PaymentData IsNot Nothing Then
                ' Single requires exactly one Header element and exactly one BIC under it; zero or
                ' several of either throw InvalidOperationException.
                Dim strBIC = PaymentData.Descendants("Header").Single.Descendants("BIC").Single.Value
                If strBIC IsNot Nothing AndAlso strBIC.Equals("VALLMTMT") Then

                    mySEPAFile.Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value

                    Trace.WriteLine("PmtInf ...", "BOV SEPA File")

                    ' PmtInfList is still empty here, so the id becomes "1 (" plus the current
                    ' tick count plus ")"; ReqdExctnDt uses Elements, so it must be a direct child
                    ' of Header, unlike Nm, IBAN and BIC which may sit at any depth.
                    Dim NewPmtInf = New J2SEPA.BOV.PmtInf With {
                        .PmtInfId = "{0} ({1})".FormatWith(mySEPAFile.PmtInfList.Count + 1, Now.Ticks.ToString.Trim),
                        .BtchBookg = _Settings.BatchBooking,
                        .ReqdExctnDt = PaymentData.Descendants("Header").Single.Elements("ReqdExctnDt").Single.Value,
                        .Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value,
                        .IBAN = PaymentData.Descendants("Header").Single.Descendants("IBAN").Single.Value,
                        .BIC = strBIC
                   }

                    'ADDRESS -----------------------------------------------------------------------------------------------------------------------------------------
                    Trace.WriteLine("Address...", "BOV SEPA File")
                    ' Casting the XElement to String yields its text; AdrLine must appear exactly
                    ' once under Header.
                    Dim _Address = CType(PaymentData.Descendants("Header").Single.Descendants("AdrLine").Single, String)
                    Trace.WriteLine($"Address: {_Address}", "BOV SEPA File")
                    Dim _array = _Address.Split(Environment.NewLine)
                    ' The address is set only when the first split part has text; the parts are
                    ' joined with commas, cut to 70 characters by Left, trimmed, and remaining
                    ' line feeds removed, so a 90-character joined address keeps its first 70.
                    If _array.Any AndAlso Not _array(0).IsNullOrEmpty Then
                        _Address = String.Join(",", _array).PadRight(40, " ").Left(70).Trim.Replace(vbLf, "")
                        Trace.WriteLine($"Address (string): {_Address}", "BOV SEPA File")
                        With NewPmtInf
                            .AdrLine1 = _Address
                        End With
                    End If

                    'ADDRESS -----------------------------------------------------------------------------------------------------------------------------------------

                    'Add Transactions
                    Trace.WriteLine("PaymentData ...", "BOV SEPA File")
                    ' Each Line element, at any depth, becomes one transaction in the single
                    ' payment block and must contain exactly one InstrId, InstdAmt, BIC, Nm and
                    ' IBAN.
                    For Each l As XElement In PaymentData.Descendants("Line")
                        Dim NewTX = New J2SEPA.BOV.CdtTrfTxInf With {
                            .InstrId = l.Descendants("InstrId").Single.Value.Replace(" ", ""),
                            .EndToEndId = Guid.NewGuid.ToString("N"),
                            .InstdAmt = l.Descendants("InstdAmt").Single.Value,
                            .BIC = l.Descendants("BIC").Single.Value
                       }

                        Trace.WriteLine($"Processing {l.Descendants("Nm").Single.Value} ...", "BOV SEPA File")

                        With NewTX
                            .Nm = l.Descendants("Nm").Single.Value
                            .IBAN = l.Descendants("IBAN").Single.Value
                            .PurposeCategory = J2SEPA.BOV.CdtTrfTxInf.enumPurposeCategoryCodes.espp
                            ' The remittance text comes from the document-wide Reference/Ref, not
                            ' the line, so every transaction gets the same text; a missing
                            ' Reference or Ref gives "??", while more than one of either throws in
                            ' Single.
                            .Ustrd = PaymentData.Descendants("Reference").DefaultIfEmpty(<Reference></Reference>).Single.Descendants("Ref").DefaultIfEmpty(<Ref>??</Ref>).Single.Value
                        End With

                        NewPmtInf.CdtTrfTxInfList.Add(NewTX)

                    Next


                    'Add Pmtinf Item
                    Trace.WriteLine("PmtInfList ...", "BOV SEPA File")
                    mySEPAFile.PmtInfList.Add(NewPmtInf)

                    Trace.WriteLine("Finalizing ...", "BOV SEPA File")

                    'Edit paramaters
                    mySEPAFile.SubscriberID = _Settings.SubscriberID
                    ' The same subscriber id fills both the file's SubscriberID and the initiating
                    ' party's other id.
                    mySEPAFile.GrpHdr_InitgPty_Id_OrgID_Othr_ID = _Settings.SubscriberID

                    'added in settings
                    Trace.WriteLine($"Saving to '{System.Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)}'...", "BOV SEPA File")
                    ' Environment variables in the configured folder are expanded here, so a value
                    ' such as %TEMP%\Payments becomes an absolute path.
                    mySEPAFile.DestinationDirectoryPath = System.Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)

                    'Generate
                    _bErrorsEncountered = Not mySEPAFile.SaveFile
                    ' A False result from SaveFile marks an error; only a successful save wraps
                    ' FilePath in EPaymentFile, otherwise EPaymentFile is reset to Nothing.
                    _EPaymentFile = If(_bErrorsEncountered, Nothing, New IO.FileInfo(mySEPAFile.FilePath))

                Else
                    ' The exception below ends the method, so neither the final trace nor the
                    ' return value is reached on this path.
                    _bErrorsEncountered = True
                    Trace.WriteLine("Error : Invalid BIC!", "BOV SEPA File")
                    Throw New J2.J2Errors.myAppException("The BIC '{0}' provided is invalid for BOV".FormatWith(strBIC))
                End If
            End If

            Trace.WriteLine($"Ready with {IIf(_bErrorsEncountered, "Errors", "No Errors")}.", "BOV SEPA File")
            Return Not _bErrorsEncountered
        End Function

        ''' <summary>
        ''' Read from the host and cached until SetSettings saves new values. It does not use the
        ''' _Settings cache.
        ''' </summary>
        Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
            Get
                If Not _SortOrder.HasValue Then
                    Dim mySettings As clsPluginSettings = Nothing

                    Dim e = New PluginSettingsEventArgs With {
                    .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting,
                    .Plugin = Me,
                    .SettingName = "General"
                }
                    RaiseSettingAction(e)

                    If e IsNot Nothing AndAlso e.SettingValue IsNot Nothing Then
                        mySettings = clsPluginSettings.DeserializeFromXML(e.SettingValue)
                    End If
                    ' An empty string from the host still deserializes to defaults, giving a
                    ' SortOrder of 50.
                    If mySettings Is Nothing Then
                        Throw New Exception("Settings values could not be deserialized!")
                    End If

                    _SortOrder = mySettings.SortOrder
                End If

                ' The cached nullable is always filled at this point, so its conversion to Byte
                ' returns the stored value.
                Return _SortOrder
            End Get
        End Property

        ''' <summary>
        ''' Follows the SortOrder pattern: its own host request rather than _Settings, cached in
        ''' _Enabled until SetSettings clears it.
        ''' </summary>
        Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
            Get
                If Not _Enabled.HasValue Then
                    Dim mySettings As clsPluginSettings = Nothing

                    Dim e = New PluginSettingsEventArgs With {
                   .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting,
                   .Plugin = Me,
                   .SettingName = "General"
               }
                    RaiseSettingAction(e)

                    If e IsNot Nothing AndAlso e.SettingValue IsNot Nothing Then
                        mySettings = clsPluginSettings.DeserializeFromXML(e.SettingValue)
                    End If
                    If mySettings Is Nothing Then
                        Throw New Exception("Settings values could not be deserialized!")
                    End If

                    _Enabled = mySettings.Enabled
                End If

                Return _Enabled
            End Get
        End Property

        Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
            Get
                Return "Example Software Co."
            End Get
        End Property

        Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
            Get
                Return "© Example Software Co."
            End Get
        End Property

        Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
            Get
                Return "Generates the BOV SEPA E-Payment file (Pain.001.001.03)."
            End Get
        End Property

        Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
            Get
                Return "BOV SEPA E-Payment (Pain.001.001.03)"
            End Get
        End Property

        Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
            Get
                Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
            End Get
        End Property

        Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
            Get
                Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
            End Get
        End Property

        Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
            Get
                Return New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
            End Get
        End Property

        Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
            Get
                ' The menu is built once per plugin instance; its only item, "Settings", opens
                ' EditSettings.
                If _ContextMenuStrip Is Nothing Then
                    _ContextMenuStrip = New ContextMenuStrip

                    _ContextMenuStrip.Items.Add("Settings", Nothing, Sub()
                                                                         EditSettings()
                                                                     End Sub)
                End If

                Return _ContextMenuStrip
            End Get
        End Property

        Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
            Get
                ' ToolTipText and Name both repeat AboutFullName.
                Return AboutFullName()
            End Get
        End Property

        Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
            Get
                ' The same GUID is returned on every call.
                Return New Guid("3E30989A-C8DB-4712-A26D-8E0AECCA1B8F")
            End Get
        End Property

        Public ReadOnly Property Logo As Image Implements iJ2BasePI.Logo
            Get
                Return My.Resources.BOV_Pain03
            End Get
        End Property

        Public ReadOnly Property Name As String Implements iJ2BasePI.Name
            Get
                Return AboutFullName()
            End Get
        End Property

        Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

        End Sub
    End Class

#Region "Class for the Plugin Settings"
    ''' <summary>
    ''' Public read-write properties are what XmlSerializer writes, so any property added here is
    ''' stored with the host's "General" setting.
    ''' </summary>
    Public Class clsPluginSettings
        Inherits J2.myPropertyGridPropertiesClass

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor to create instances while
        ''' deserializing.
        ''' </summary>
        Public Sub New()
        End Sub

        Private _SortOrder As Byte = 50
        <System.ComponentModel.DefaultValue(50)>
        Public Property SortOrder As Byte
            Set(value As Byte)
                ' A Byte cannot be negative, so in effect only values above 99, such as 120, are
                ' rejected, and the old value is kept.
                If Not CInt(value).IsBetween(0, 99) Then
                    Throw New System.Exception("Sort Order value must be between 0 and 99")
                End If
                _SortOrder = value
            End Set
            Get
                Return _SortOrder
            End Get
        End Property

        Private _Enabled As Boolean = True
        <System.ComponentModel.DefaultValue(True)>
        Public Property Enabled As Boolean
            Set(value As Boolean)
                _Enabled = value
            End Set
            Get
                Return _Enabled
            End Get
        End Property

        <System.ComponentModel.DefaultValue("")>
        Property IBANNumber As String = ""
        <System.ComponentModel.DefaultValue("")>
        Property BICCode As String = ""

        Private _SubscriberID As String = Nothing
        <System.ComponentModel.DefaultValue("")>
        Public Property SubscriberID As String
            Set(value As String)
                ' The id is upper-cased before the check, so "abc123" is stored as "ABC123"; a
                ' failing value throws FormatException and leaves the previous id in place.
                value = value.ToUpper
                If Not System.Text.RegularExpressions.Regex.IsMatch(value, J2.J2RegEx.GetRegEx.SafeTextStrict(6, 6)) Then
                    Throw New System.FormatException("Subscriber ID is of an invalid format. Please check!")
                Else
                    _SubscriberID = value
                End If
            End Set
            Get
                Return _SubscriberID
            End Get
        End Property

        Private _DestinationDirectoryPath As String = Nothing
        <System.ComponentModel.DefaultValue(""), System.ComponentModel.Editor(GetType(J2.GenericFolderEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property DestinationDirectoryPath As String
            Set(value As String)
                ' No check is made here; the path is only expanded for environment variables when
                ' the file is generated.
                _DestinationDirectoryPath = value
            End Set
            Get
                Return _DestinationDirectoryPath
            End Get
        End Property

        ''' <summary>
        ''' Copied into each payment block's BtchBookg when the file is generated.
        ''' </summary>
        Public Property BatchBooking As Boolean = True

        ''' <summary>
        ''' An empty string returns a settings object with default values. The text is written as
        ''' UTF-8, as SerializeToXML reads it.
        ''' </summary>
        Public Shared Function DeserializeFromXML(ByVal XMLString As String) As clsPluginSettings
            Dim _XmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(clsPluginSettings))
            Dim _DeserializedSettings As clsPluginSettings = Nothing

            Using m As New MemoryStream

                ' Exactly the UTF-8 byte count is written, so multibyte characters are copied
                ' whole; the stream is then rewound for the serializer.
                m.Write(System.Text.Encoding.UTF8.GetBytes(XMLString), 0, System.Text.Encoding.UTF8.GetByteCount(XMLString))
                m.Seek(0, SeekOrigin.Begin)

                ' Only an empty input string leaves the stream empty, and that case returns a new
                ' object with default values instead of calling the serializer.
                If m.Length > 0 Then
                    _DeserializedSettings = CType(_XmlSerializer.Deserialize(m), clsPluginSettings)
                Else
                    _DeserializedSettings = New clsPluginSettings
                End If

                m.Close()
            End Using

            Return _DeserializedSettings
        End Function

        Public Function SerializeToXML() As String
            Dim _SerializedSettingsString As String = ""
            Try
                Dim _XmlSerializer As New System.Xml.Serialization.XmlSerializer(Me.GetType)

                Using m As New MemoryStream
                    _XmlSerializer.Serialize(m, Me)

                    m.Seek(0, SeekOrigin.Begin)
                    ' On any exception the string stays empty and Debugger.Break is called, and
                    ' DeserializeFromXML would later turn that empty string into default settings.
                    _SerializedSettingsString = New StreamReader(m, System.Text.Encoding.UTF8).ReadToEnd
                    m.Close()
                End Using

            Catch ex As Exception
                Debugger.Break()
            End Try
            Return _SerializedSettingsString
        End Function

    End Class
#End Region
End Namespace

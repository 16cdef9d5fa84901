' Implements a payment-file plugin that turns an XML payment batch into a credit-transfer
' initiation file, using settings it loads from the host on demand. Settings move through the
' SettingsAction event: GetSettings asks the host for the "General" XML and caches it in
' _Settings, and SetSettings sends it back serialized. EditSettings lets the host show _Settings
' in a property grid and saves it only if the host clears Cancel. GenerateEPaymentFile must run
' after PaymentData is set, and EPaymentFile reports its result.
Imports J2

Namespace HSBC_EPayments
  Public Class HSBC
    Implements IBSPI.iEPayments, J2BasePI.iJ2BasePI, IBSPI.IIBSPI, J2BasePI.iJ2BaseSettingsPI

#Region "Private Variables"

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Expected to hold one Header element and any number of Line elements, each with the child
    ''' elements that GenerateEPaymentFile reads.
    ''' </summary>
    Public Property PaymentData As XElement Implements IBSPI.iEPayments.PaymentData
    Public ReadOnly Property EPaymentFile As IO.FileInfo Implements IBSPI.iEPayments.EPaymentFile
      Get
        Return _EPaymentFile
      End Get
    End Property
    ''' <summary>
    ''' Set only by GenerateEPaymentFile, to the saved file on success or Nothing when the save
    ''' fails.
    ''' </summary>
    Private _EPaymentFile As IO.FileInfo = Nothing
#End Region

#Region "Public Methods"
#End Region

#Region "IEPayments Interface"
    Public ReadOnly Property IBAN As String Implements IBSPI.iEPayments.IBAN
      Get
        ' Loads settings from the host on first use, so reading this property can raise
        ' SettingsAction or throw if no value comes back.
        GetSettings()
        Return _Settings.IBANNumber
      End Get
    End Property

    Public ReadOnly Property BIC As String Implements IBSPI.iEPayments.BIC
      Get
        GetSettings()
        Return _Settings.BICCode
      End Get
    End Property

    ''' <summary>
    ''' Returns True when a file was saved; with no PaymentData it also returns True, but nothing is
    ''' written and EPaymentFile keeps its previous value.
    ''' </summary>
    Public Function GenerateEPaymentFile() As Boolean Implements IBSPI.iEPayments.GenerateEPaymentFile
      Dim blnError As Boolean = False
      GetSettings()
      ' A GUID in "N" format is 32 hex digits with no hyphens, so each run gets a new message id.
      Dim Pain001 = New J2SEPA.HSBC.CstmrCdtTrfInitn() With {.MsgId = Guid.NewGuid.ToString("N")}

      If Not PaymentData Is Nothing Then
        ' Descendants searches every depth, and Single throws unless exactly one Header and
        ' exactly one BIC under it exist, so malformed data fails here rather than producing a
        ' partial file.
        Dim HeaderBIC = PaymentData.Descendants("Header").Single.Descendants("BIC").Single.Value
        Select Case HeaderBIC
          Case "MMEBMTMT"
            Pain001.Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value
            Dim PmtInf = New J2SEPA.HSBC.PmtInf
            With PmtInf
              ' Computed before PmtInf is added to the list, so for an empty list the first block
              ' gets id "1".
              .PmtInfId = (Pain001.PmtInfList.Count + 1).ToString
              .BtchBookg = _Settings.BatchBooking
              ' CDate and CDec below parse with the current culture, so dates and decimal
              ' separators in the XML must match it.
              .ReqdExctnDt = CDate(PaymentData.Descendants("Header").Single.Descendants("ReqdExctnDt").Single.Value)
              .Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value
              .IBAN = PaymentData.Descendants("Header").Single.Descendants("IBAN").Single.Value
              .BIC = HeaderBIC
              ' Each Line becomes one transaction in the single payment block; Single throws if a
              ' Line lacks one of the listed fields or repeats it.
              For Each Pmt As XElement In PaymentData.Descendants("Line")
                Dim Transaction As New J2SEPA.HSBC.CdtTrfTxInf
                Transaction.InstrId = Pmt.Descendants("InstrId").Single.Value
                ' Every transaction gets a fresh end-to-end id rather than one taken from the
                ' input.
                Transaction.EndToEndId = Guid.NewGuid.ToString("N")
                Transaction.InstdAmt = CDec(Pmt.Descendants("InstdAmt").Single.Value)
                Transaction.BIC = Pmt.Descendants("BIC").Single.Value
                Transaction.Nm = Pmt.Descendants("Nm").Single.Value
                Transaction.IBAN = Pmt.Descendants("IBAN").Single.Value
                .CdtTrfTxInfList.Add(Transaction)
              Next
            End With
            Pain001.PmtInfList.Add(PmtInf)
            Pain001.SubscriberID = _Settings.SubscriberID
            ' Expands tokens such as "%TEMP%\out" to the real folder; a Nothing path makes this
            ' call throw an ArgumentNullException.
            Pain001.DestinationDirectoryPath = Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)
            Pain001.OrganizationOtherIdentification = Guid.NewGuid.ToString("N")
            blnError = Not Pain001.SaveFile
            ' FilePath is read only after SaveFile succeeds, so a failed save leaves EPaymentFile
            ' as Nothing.
            _EPaymentFile = If(blnError, Nothing, New IO.FileInfo(Pain001.FilePath))
          Case Else
            blnError = True
            ' Any header BIC other than the single accepted value ends the call with an exception,
            ' so the return below is not reached.
            Throw New J2.J2Errors.myAppException("The BIC '{0}' provided is invalid for HSBC".FormatWith(HeaderBIC))
        End Select
      End If
      Return Not blnError
    End Function

#End Region

#Region "J2BasePI.iJ2BasePI Interface"

    Private Sub PluginInitialized() Implements J2BasePI.iJ2BasePI.PluginInitialized
    End Sub

#Region "iJ2BasePI interface classes"
    ''' <summary>
    ''' Read from the host and cached until SetSettings saves new values. This uses
    ''' a local settings object, so the _Settings field is not filled.
    ''' </summary>
    Private _SortOrder As Byte? = Nothing
    Public ReadOnly Property SortOrder As Byte Implements J2BasePI.iJ2BasePI.SortOrder
      Get
        ' Cached after the first read; SetSettings resets it to Nothing so the next read fetches
        ' the saved value.
        If _SortOrder Is Nothing Then
          Dim mySettings As clsPluginSettings = Nothing
          Dim PSEA = New J2BasePI.PluginSettingsEventArgs() With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
          RaiseSettingAction(PSEA)
          ' An empty string still yields settings, because DeserializeFromXML returns a default
          ' instance with SortOrder 50 for empty input; only a Nothing value leads to the throw
          ' below.
          If Not PSEA.SettingValue Is Nothing Then mySettings = clsPluginSettings.DeserializeFromXML(PSEA.SettingValue)
          If mySettings Is Nothing Then Throw New Exception("Settings values could not be deserialized!")
          _SortOrder = mySettings.SortOrder
        End If
        Return _SortOrder.Value
      End Get
    End Property

    Private _Enabled As Boolean? = Nothing
    Public ReadOnly Property Enabled As Boolean Implements J2BasePI.iJ2BasePI.Enabled
      Get
        ' Uses the same fetch-and-cache pattern as SortOrder, also cleared by SetSettings.
        If _Enabled Is Nothing Then
          Dim mySettings As clsPluginSettings = Nothing
          Dim PSEA = New J2BasePI.PluginSettingsEventArgs() With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
          RaiseSettingAction(PSEA)
          If Not PSEA.SettingValue Is Nothing Then mySettings = clsPluginSettings.DeserializeFromXML(PSEA.SettingValue)
          If mySettings Is Nothing Then Throw New Exception("Settings values could not be deserialized!")
          _Enabled = mySettings.Enabled
        End If
        Return _Enabled.Value
      End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements J2BasePI.iJ2BasePI.AboutAuthor
      Get
        Return ("Contoso Software")
      End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements J2BasePI.iJ2BasePI.AboutCopyright
      Get
        Return ("© Contoso Software")
      End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements J2BasePI.iJ2BasePI.AboutDescription
      Get
        Return ("Generates the HSBC SEPA E-Payment file (Pain.001.001.02).")
      End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements J2BasePI.iJ2BasePI.AboutFullName
      Get
        Return ("HSBC SEPA E-Payment (Pain.001.001.02)")
      End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements J2BasePI.iJ2BasePI.AboutDate
      Get
        Return Reflection.Assembly.GetExecutingAssembly.LastWriteTime
      End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements J2BasePI.iJ2BasePI.AboutVersion
      Get
        Return Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
      End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements J2BasePI.iJ2BasePI.DLLFile
      Get
        Return (New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)).FullName
      End Get
    End Property

    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements J2BasePI.iJ2BasePI.ContextMenuStrip
      Get
        ' Built once on first access; its single Settings item opens EditSettings.
        If _ContextMenuStrip Is Nothing Then
          _ContextMenuStrip = New ContextMenuStrip()
          _ContextMenuStrip.Items.Add("Settings", Nothing, AddressOf EditSettings)
        End If
        Return _ContextMenuStrip
      End Get
    End Property
    Private _ContextMenuStrip As ContextMenuStrip = Nothing

    Public ReadOnly Property ToolTipText As String Implements J2BasePI.iJ2BasePI.ToolTipText
      Get
        Return Me.AboutFullName
      End Get
    End Property

    Public ReadOnly Property UID As Guid Implements J2BasePI.iJ2BasePI.UID
      Get
        ' Returns the same GUID on every call, so the plugin's identity stays fixed across loads.
        Return New Guid("07DAA7B1-BD75-4042-B4E3-07DFBE24A7D2")
      End Get
    End Property

    Public ReadOnly Property Logo As Image Implements J2BasePI.iJ2BasePI.Logo
      Get
        Return My.Resources.HSBC_Pain02
      End Get
    End Property

    Public ReadOnly Property Name As String Implements J2BasePI.iJ2BasePI.Name
      Get
        Return Me.AboutFullName
      End Get
    End Property

#Region "Events"
    Public Event PropertyGridSettings As ComponentModel.CancelEventHandler Implements J2BasePI.iJ2BasePI.PropertyGridSettings

    Public Event SettingsAction As J2BasePI.PluginSettingsEventHandler Implements J2BasePI.iJ2BasePI.SettingsAction

#End Region

#End Region

#End Region

#Region "J2BasePI.iJ2BaseSettingsPI Interface"
    ''' <summary>
    ''' Defined by iJ2BaseSettingsPI interface. Implements the enumSettingsType.
    ''' </summary>
    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = Nothing Implements J2BasePI.iJ2BaseSettingsPI.enuSettingsType
    ''' <summary>
    ''' Defined by iJ2BaseSettingsPI interface. Implements the GetSuffixName.
    ''' </summary>
    Public Property GetSuffixName As String = "" Implements J2BasePI.iJ2BaseSettingsPI.GetSuffixName

#Region "Events"
    ''' <summary>
    ''' ByRef lets the host's handler fill SettingValue in the same args object that callers read
    ''' afterwards; with no handler attached, every settings read or write throws.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
      If SettingsActionEvent IsNot Nothing Then
        RaiseEvent SettingsAction(Me, e)
      Else
        Throw New Exception("Event 'SettingsAction' is not handled!")
      End If
    End Sub
#End Region

    ''' <summary>
    ''' Shared cache between GetSettings, EditSettings, SetSettings and the IBAN, BIC and
    ''' file-generation members; Nothing means "load from host on next use".
    ''' </summary>
    Friend _Settings As clsPluginSettings = Nothing
    Public Sub EditSettings() Implements J2BasePI.iJ2BaseSettingsPI.EditSettings
      GetSettings()
      ' Cancel starts as True, so the host's handler must set it to False for the edits to be
      ' saved.
      Dim CancelArgs As New System.ComponentModel.CancelEventArgs() With {.Cancel = True}
      RaiseEvent PropertyGridSettings(_Settings, CancelArgs)
      If Not CancelArgs.Cancel Then
        SetSettings()
      Else
        ' Discards any edits made in the grid, so the next GetSettings reloads the stored values
        ' from the host.
        _Settings = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Does nothing if settings are already cached; otherwise asks the host once and deserializes
    ''' the reply.
    ''' </summary>
    Private Sub GetSettings()
      If _Settings Is Nothing Then
        Dim PSEA = New J2BasePI.PluginSettingsEventArgs With {
          .SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting,
          .Plugin = Me,
          .SettingName = "General"
        }
        RaiseSettingAction(PSEA)
        If Not PSEA.SettingValue Is Nothing Then
          _Settings = clsPluginSettings.DeserializeFromXML(PSEA.SettingValue)
        Else
          ' Only a Nothing value fails here; an empty string deserializes to default settings.
          Throw New Exception("Could not get Settigns for this Plugin!")
        End If
      End If
    End Sub

    Private Sub SetSettings()
      If _Settings IsNot Nothing Then
        Dim PSEA = New J2BasePI.PluginSettingsEventArgs With {
              .SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting,
              .Plugin = Me,
              .SettingName = "General"
            }
        ' If serialization fails, SerializeToXML returns an empty string, and that is what the
        ' host receives.
        PSEA.SettingValue = _Settings.SerializeToXML
        ' The args are raised as SetSetting, carrying the serialized settings.
        PSEA.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SetSetting
        RaiseSettingAction(PSEA)
        ' Clearing both caches makes SortOrder and Enabled re-read the host, since they do not use
        ' _Settings.
        _SortOrder = Nothing
        _Enabled = Nothing
      End If
    End Sub
#End Region

  End Class
End Namespace

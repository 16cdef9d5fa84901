' Builds a bank payment file from the XML in PaymentData and exposes the plugin's metadata and
' settings to the host. Settings live in a lazily loaded clsPluginSettings. GetSettings fetches it
' by raising SettingsAction with a read request, so IBAN, BIC, GenerateEPaymentFile and
' EditSettings all depend on a SettingsAction handler unless settings are already loaded.
' GenerateEPaymentFile maps the Header element onto one group header and one payment block, adds
' one credit transfer per Line element, and saves through PainSCTfh. EditSettings passes the
' settings to a PropertyGridSettings handler and writes them back only when that handler clears
' Cancel.
Imports IBSPI
Imports J2
Imports J2BasePI
Imports J2SEPA
Imports J2SEPA.APS

Namespace APS_EPayments
Public Class APS
    Implements IBSPI.iEPayments, iJ2BasePI, IIBSPI, iJ2BaseSettingsPI

    ''' <summary>
    ''' Each field read from this element uses Single, so a missing or repeated Header, or a missing
    ''' or repeated child element inside it or inside a Line, throws InvalidOperationException.
    ''' </summary>
    Public Property PaymentData As XElement Implements IBSPI.iEPayments.PaymentData
    ''' <summary>
    ''' Only GenerateEPaymentFile sets this: the saved file on success, or Nothing when SaveFile
    ''' reports failure.
    ''' </summary>
    Public ReadOnly Property EPaymentFile As IO.FileInfo = Nothing Implements IBSPI.iEPayments.EPaymentFile
    ''' <summary>
    ''' Loads settings on first use, so reading this can raise SettingsAction or throw when no
    ''' handler is attached.
    ''' </summary>
    Public ReadOnly Property IBAN As String Implements IBSPI.iEPayments.IBAN
        Get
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
    ''' Returns False only when SaveFile fails. An unaccepted header BIC throws instead. When
    ''' PaymentData is Nothing, nothing is written and the result is True.
    ''' </summary>
    Public Function GenerateEPaymentFile() As Boolean Implements IBSPI.iEPayments.GenerateEPaymentFile

        Dim blnError As Boolean = False

        GetSettings()

        Dim myAPS As New PainSCTfh
        Dim strBIC As String

        If PaymentData IsNot Nothing Then

            ' The header BIC gates the whole run; only one literal value is accepted below.
            strBIC = PaymentData.Descendants("Header").Single.Descendants("BIC").Single.Value

            If strBIC IsNot Nothing AndAlso strBIC.Equals("APSBMTMT") Then

                myAPS.BankBIC = "APSBMTMT"
                myAPS.CustCode = _Settings.CorporateBusinessCode
                myAPS.FileRef = PaymentData.Descendants("Header").Single.Descendants("FileRef").Single.Value
                myAPS.FileType = PaymentData.Descendants("Header").Single.Descendants("FileType").Single.Value
                myAPS.FileIO = PaymentData.Descendants("Header").Single.Descendants("FileIO").Single.Value
                myAPS.TstCode = _Settings.TestCode.GetStringReference

                Dim myGrpHdr As New GrpHdr
                ' The code and the yyyyMMdd date fill the placeholders, so a code of 123 gives
                ' PAIN001-77123, then the eight date digits, then 001.
                myGrpHdr.MsgId = "PAIN001-77{0}{1}001".FormatWith(_Settings.CorporateBusinessCode,
                                                                  Date.Now.ToString("yyyyMMdd"))
                myGrpHdr.Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value

                Dim myPmtInf As New PmtInf
                myPmtInf.PmtInfId = PaymentData.Descendants("Header").Single.Descendants("PmtInfId").Single.Value
                myPmtInf.BtchBookg = _Settings.BatchBooking
                ' CDate parses with the current culture; text it cannot read throws
                ' InvalidCastException.
                myPmtInf.ReqdExctnDt = CDate(PaymentData.Descendants("Header").Single.Descendants("ReqdExctnDt").Single.Value)
                myPmtInf.Nm = PaymentData.Descendants("Header").Single.Descendants("Nm").Single.Value
                myPmtInf.IBAN = PaymentData.Descendants("Header").Single.Descendants("IBAN").Single.Value
                myPmtInf.BIC = strBIC

                ' Line elements are collected from anywhere in the document. With none, the
                ' payment block is saved with no transfers.
                For Each lineItem As XElement In PaymentData.Descendants("Line")

                    Dim myCreditTransfer As New CdtTrfTxInf()

                    ' CDec also follows the current culture, so a non-numeric amount throws and no
                    ' file is saved.
                    myCreditTransfer.InstdAmt = CDec(lineItem.Descendants("InstdAmt").Single.Value)
                    myCreditTransfer.Nm = lineItem.Descendants("Nm").Single.Value
                    ' A new GUID per line, written as 32 hex digits with no hyphens, so
                    ' regenerating the same data yields different ids.
                    myCreditTransfer.EndToEndId = Guid.NewGuid.ToString("N")
                    myCreditTransfer.BankBIC = lineItem.Descendants("BIC").Single.Value

                    myCreditTransfer.IBAN = lineItem.Descendants("IBAN").Single.Value
                    myCreditTransfer.Ustrd = lineItem.Descendants("Ustrd").Single.Value

                    myPmtInf.CdtTrfTxInfList.Add(myCreditTransfer)

                Next

                ' Every transfer goes into this single payment block under this single group
                ' header.
                myGrpHdr.PmtInfList.Add(myPmtInf)

                myAPS.GrpHdrList.Add(myGrpHdr)
                myAPS.CBC = _Settings.CorporateBusinessCode

                ' Expands %VAR% tokens in the configured path before the file is written there.
                myAPS.DestinationDirectoryPath = Environment.ExpandEnvironmentVariables(_Settings.DestinationDirectoryPath)

                ' SaveFile's result drives both the return value and EPaymentFile; FilePath is
                ' read only after a successful save.
                blnError = Not myAPS.SaveFile()
                _EPaymentFile = If(blnError, Nothing, New IO.FileInfo(myAPS.FilePath))

            Else
                blnError = True

                ' Throwing here leaves EPaymentFile holding whatever an earlier run set.
                Throw New J2Errors.myAppException("The BIC '{0}' provided is invalid for APS".FormatWith(strBIC))

            End If

        End If

        Return Not blnError

    End Function

#Region "J2BasePI"

    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "Contoso Ltd"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© Contoso Ltd"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return "Generates the APS SEPA E-Payment file (Pain.001.001.03)."
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return "APS SEPA E-Payment (Pain.001.001.03)"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            Return Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            Return Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            ' Wraps the assembly location in FileInfo to return its full path.
            Return New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

#End Region

#Region "IBSPI"

    ''' <summary>
    ''' Nothing means not yet read. SetSettings clears both fields so the next read asks the host
    ''' again.
    ''' </summary>
    Private _SortOrder As Byte? = Nothing
    Private _Enabled As Boolean? = Nothing

    Public ReadOnly Property SortOrder As Byte Implements IIBSPI.SortOrder
        Get
            ' This is cached after the first read, separately from _Settings, until SetSettings
            ' saves new values.
            If _SortOrder Is Nothing Then
                Dim mySettings As clsPluginSettings = Nothing
                Dim myArgs As New PluginSettingsEventArgs With {.SettingAction = Nothing, .Plugin = Me, .SettingName = "General"}
                RaiseSettingAction(myArgs)
                If myArgs.SettingValue IsNot Nothing Then
                    mySettings = clsPluginSettings.DeserializeFromXML(myArgs.SettingValue)
                End If
                ' Throws both when the host returns no value and when deserializing yields
                ' Nothing. It reads into a local, so _Settings stays untouched.
                If mySettings Is Nothing Then Throw New Exception("Settings values could not be deserialized!")
                _SortOrder = mySettings.SortOrder
            End If
            Return _SortOrder.Value
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IIBSPI.Enabled
        Get
            ' Uses the same read-and-cache pattern as SortOrder, from the same General setting.
            If _Enabled Is Nothing Then
                Dim mySettings As clsPluginSettings = Nothing
                Dim myArgs As New PluginSettingsEventArgs With {.SettingAction = Nothing, .Plugin = Me, .SettingName = "General"}
                RaiseSettingAction(myArgs)
                If myArgs.SettingValue IsNot Nothing Then
                    mySettings = clsPluginSettings.DeserializeFromXML(myArgs.SettingValue)
                End If
                If mySettings Is Nothing Then Throw New Exception("Settings values could not be deserialized!")
                _Enabled = mySettings.Enabled
            End If
            Return _Enabled.Value
        End Get
    End Property

    Private _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing
    Public ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip Implements IIBSPI.ContextMenuStrip
        Get
            ' The menu is built once and reused; its single Settings item opens EditSettings.
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() EditSettings())
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements IIBSPI.ToolTipText
        Get
            Return AboutFullName
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements IIBSPI.UID
        Get
            ' The same GUID is parsed from the literal on every call.
            Return New Guid("{70823BD1-226E-4E49-8642-DCDD9D38F51B}")
        End Get
    End Property

    Public ReadOnly Property Logo As Drawing.Image Implements IIBSPI.Logo
        Get
            Return My.Resources.APS_Pain03
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IIBSPI.Name
        Get
            Return AboutFullName
        End Get
    End Property

    Public Event PropertyGridSettings As System.ComponentModel.CancelEventHandler Implements IIBSPI.PropertyGridSettings

    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BaseSettingsPI.SettingsAction


    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    Public Property enuSettingsType As App_Library.enumPluginSettingsType = Nothing Implements iJ2BaseSettingsPI.enuSettingsType

    ''' <summary>
    ''' Handlers answer by filling SettingValue on the same args object, which callers read after
    ''' this returns. With no handler attached it throws rather than leaving SettingValue empty.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    Public Sub EditSettings() Implements IIBSPI.EditSettings

        GetSettings()
        ' Cancel starts True, so with no PropertyGridSettings handler, or one that leaves Cancel
        ' set, nothing is saved.
        Dim myCancelEventArgs As New System.ComponentModel.CancelEventArgs() With {.Cancel = True}
        RaiseEvent PropertyGridSettings(_Settings, myCancelEventArgs)

        If Not myCancelEventArgs.Cancel Then
            SetSettings()
        Else
            ' Dropping the object discards any in-place edits, and the next GetSettings reloads
            ' from the host.
            _Settings = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Shared by all members as the settings cache; Nothing means not loaded, so the next access
    ''' triggers a host read.
    ''' </summary>
    Friend _Settings As clsPluginSettings = Nothing

    Private Sub GetSettings()

        ' Only the first call, or the first after EditSettings discards edits, asks the host.
        If _Settings Is Nothing Then
            ' A Nothing SettingAction is the read request. SetSettings uses SetSetting to
            ' write.
            Dim myArgs As New PluginSettingsEventArgs() With {.SettingAction = Nothing, .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(myArgs)
            ' A handler that leaves SettingValue as Nothing makes this throw instead of caching
            ' empty settings.
            If myArgs.SettingValue IsNot Nothing Then
                _Settings = clsPluginSettings.DeserializeFromXML(myArgs.SettingValue)
            Else
                Throw New Exception("Could not get Settigns for this Plugin!")
            End If
        End If

    End Sub

    Private Sub SetSettings()

        ' With no loaded settings there is nothing to write, so this does nothing.
        If _Settings IsNot Nothing Then
            Dim myArgs As New PluginSettingsEventArgs() With {.SettingAction = Nothing, .Plugin = Me, .SettingName = "General"}
            myArgs.SettingValue = _Settings.SerializeToXML
            myArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSetting
            RaiseSettingAction(myArgs)
            ' Clearing these caches makes SortOrder and Enabled reread the values just written.
            _SortOrder = Nothing
            _Enabled = Nothing
        End If

    End Sub

    Private Sub iJ2BasePI_PluginInitialized() Implements iJ2BasePI.PluginInitialized
    End Sub

#End Region

End Class
End Namespace

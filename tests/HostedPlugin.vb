Imports System.IO
Imports J2BasePI

''' <summary>
''' A plug-in driven as the host drives it: the host answers GetSetting with the stored settings
''' XML, records each SetSetting, and hands in the payment data. Files go into a folder of its own.
''' </summary>
Friend Class HostedPlugin
    Implements IDisposable

    ''' <summary>
    ''' This IBAN is used both as the stored settings' IBAN and as the header IBAN of PaymentData,
    ''' so the tests can compare both against one constant.
    ''' </summary>
    Public Const DebtorIBAN = "MT84MALT011000012345MTLCAST001S"

    Public ReadOnly Plugin As iJ2BasePI
    ''' <summary>Its name holds a Maltese letter, which the stored settings must keep.</summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "Ħamrun-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The handler reads this field at each GetSetting, not once. Tests can therefore replace it,
    ''' or set it to Nothing, after construction and the plug-in sees the change.
    ''' </summary>
    Public Stored As String
    ''' <summary>
    ''' Each SetSetting value is kept in order instead of being written anywhere, so a test can
    ''' check what the plug-in would have stored.
    ''' </summary>
    Public ReadOnly Saved As New List(Of String)

    ''' <summary>
    ''' The folder is created first because the stored settings point DestinationDirectoryPath at
    ''' it.
    ''' </summary>
    Public Sub New(pluginType As Type)
        Directory.CreateDirectory(Folder)
        Plugin = CType(Activator.CreateInstance(pluginType), iJ2BasePI)
        Stored = StoredSettings(pluginType)
        AddHandler Plugin.SettingsAction,
            Sub(sender, e)
                If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting Then
                    e.SettingValue = Stored
                Else
                    Saved.Add(e.SettingValue)
                End If
            End Sub
    End Sub

    Public ReadOnly Property Payments As IBSPI.iEPayments
        Get
            ' The cast throws InvalidCastException if the plug-in does not implement iEPayments.
            Return CType(Plugin, IBSPI.iEPayments)
        End Get
    End Property

    ''' <summary>The header BIC that the plug-in takes.</summary>
    Public ReadOnly Property BankBIC As String
        Get
            ' APS gives APSBMTMT, HSBC gives MMEBMTMT, and any other type (BOV and BOV09) gives
            ' VALLMTMT, matching the BICCode that StoredSettings gives each type.
            Return If(TypeOf Plugin Is APS_EPayments.APS, "APSBMTMT", If(TypeOf Plugin Is HSBC_EPayments.HSBC, "MMEBMTMT", "VALLMTMT"))
        End Get
    End Property

    ''' <summary>
    ''' The data is passed on as it comes, Nothing included, so tests can feed edited or empty
    ''' payment data.
    ''' </summary>
    Public Function Pay(data As XElement) As Boolean
        Payments.PaymentData = data
        Return Payments.GenerateEPaymentFile
    End Function

    Public Function Pay() As Boolean
        Return Pay(PaymentData(BankBIC))
    End Function

    ''' <summary>The one file written into the folder.</summary>
    Public ReadOnly Property Written As String
        Get
            ' Single throws unless the folder holds exactly one file, so a test that reads Written
            ' also checks that exactly one file was written.
            Return Directory.GetFiles(Folder).Single
        End Get
    End Property

    ''' <summary>
    ''' SortOrder 7 and Enabled False differ from a fresh settings object's state, and the tests
    ''' assert them back through the plug-in. Every type that is neither APS nor HSBC gets BOV
    ''' settings.
    ''' </summary>
    Private Function StoredSettings(pluginType As Type) As String
        Select Case pluginType
            Case GetType(APS_EPayments.APS)
                ' The APS test expects CorporateBusinessCode "1234" to reappear as CustCode, as
                ' CBC and inside the MsgId. It expects ProductionSystem to appear as TstCode "P".
                Return New APS_EPayments.clsPluginSettings With {.CorporateBusinessCode = "1234", .DestinationDirectoryPath = Folder,
                    .SortOrder = 7, .Enabled = False, .IBANNumber = DebtorIBAN, .BICCode = "APSBMTMT",
                    .TestCode = APS_EPayments.enumTestCode.ProductionSystem}.SerializeToXML
            Case GetType(HSBC_EPayments.HSBC)
                ' The subscriber IDs are given in lower case. The tests expect them upper-cased in
                ' the file names, as HSBCSUB0001 and BOVSUB.
                Return New HSBC_EPayments.clsPluginSettings With {.SubscriberID = "hsbcsub0001", .DestinationDirectoryPath = Folder,
                    .SortOrder = 7, .Enabled = False, .IBANNumber = DebtorIBAN, .BICCode = "MMEBMTMT"}.SerializeToXML
            Case Else
                Return New BOV_EPayments.clsPluginSettings With {.SubscriberID = "bovsub", .DestinationDirectoryPath = Folder,
                    .SortOrder = 7, .Enabled = False, .IBANNumber = DebtorIBAN, .BICCode = "VALLMTMT"}.SerializeToXML
        End Select
    End Function

    ''' <summary>
    ''' The two lines hold 100.5 and 250, so the tests expect NbOfTxs 2 and CtrlSum 350.50. The
    ''' InstrIds contain a space, which BOV drops and HSBC keeps. Reference/Ref is what the BOV
    ''' plug-ins put in Ustrd.
    ''' </summary>
    Public Shared Function PaymentData(bic As String) As XElement
        Return <Payments>
                   <Header>
                       <BIC><%= bic %></BIC>
                       <Nm>Acme Payroll Ltd</Nm>
                       <IBAN><%= DebtorIBAN %></IBAN>
                       <ReqdExctnDt>2026-12-20</ReqdExctnDt>
                       <AdrLine>1 Merchants Street</AdrLine>
                       <FileRef>REF001</FileRef>
                       <FileType>SCT</FileType>
                       <FileIO>I</FileIO>
                       <PmtInfId>PMT-001</PmtInfId>
                   </Header>
                   <Line>
                       <InstrId>EMP 1</InstrId><InstdAmt>100.5</InstdAmt><BIC>VALLMTMT</BIC><Nm>Joe Borg</Nm>
                       <IBAN>MT31VALL22013000000040012345678</IBAN><Ustrd>Salary EMP 1</Ustrd>
                       <Adr_TwnNm>Valletta</Adr_TwnNm><Adr_Ctry>MT</Adr_Ctry>
                   </Line>
                   <Line>
                       <InstrId>EMP 2</InstrId><InstdAmt>250</InstdAmt><BIC>MMEBMTMT</BIC><Nm>Mary Camilleri</Nm>
                       <IBAN>MT10MMEB44093000000009027293051</IBAN><Ustrd>Salary EMP 2</Ustrd>
                       <Adr_TwnNm>Sliema</Adr_TwnNm><Adr_Ctry>MT</Adr_Ctry>
                   </Line>
                   <Reference><Ref>Salary 12/2026</Ref></Reference>
               </Payments>
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the folder together with any file a test wrote into it.
        Directory.Delete(Folder, True)
    End Sub
End Class

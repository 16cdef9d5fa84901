Imports System.ComponentModel
Imports System.IO
Imports <xmlns:p2="urn:iso:std:iso:20022:tech:xsd:pain.001.001.02">
Imports <xmlns:p3="urn:iso:std:iso:20022:tech:xsd:pain.001.001.03">
Imports <xmlns:p9="urn:iso:std:iso:20022:tech:xsd:pain.001.001.09">

Public Class PluginTests

    ''' <summary>
    ''' Each Theory that uses this list runs once for each of the four plug-in types.
    ''' </summary>
    Public Shared ReadOnly Property Plugins As New TheoryData(Of Type) From {
        GetType(APS_EPayments.APS), GetType(BOV_EPayments.BOV), GetType(BOV_EPayments.BOV09), GetType(HSBC_EPayments.HSBC)}

    ''' <summary>The payment data and the stored settings that every version's document holds.</summary>
    Private Shared Sub AssertPayments(document As XElement, bic As String)
        ' The namespace is taken from the document's own root, so one helper checks
        ' pain.001.001.02, .03 and .09 alike.
        Dim ns = document.Name.Namespace
        ' Value joins the text of all of an element's descendants. Container elements such as
        ' FinInstnId or ReqdExctnDt therefore compare equal to the single value inside them.
        Dim values = Function(name As String) document.Descendants(ns + name).Select(Function(e) e.Value).ToArray
        ' NbOfTxs and CtrlSum may appear in both the group header and the payment block, so only
        ' the first of each is checked. 350.50 is 100.5 plus 250, with two decimals.
        Assert.Equal("2", values("NbOfTxs").First)
        Assert.Equal("350.50", values("CtrlSum").First)
        Assert.Equal("true", values("BtchBookg").Single)
        ' The names come in document order: the initiating party, the debtor, then the creditor of
        ' each line.
        Assert.Equal({"Acme Payroll Ltd", "Acme Payroll Ltd", "Joe Borg", "Mary Camilleri"}, values("Nm"))
        Assert.Equal({"2026-12-20"}, values("ReqdExctnDt"))
        ' The debtor agent's BIC comes first, then each creditor agent's BIC, whether the element
        ' is named BIC or BICFI.
        Assert.Equal({bic, "VALLMTMT", "MMEBMTMT"}, values("FinInstnId"))
        Assert.Equal({HostedPlugin.DebtorIBAN, "MT31VALL22013000000040012345678", "MT10MMEB44093000000009027293051"}, values("IBAN"))
        ' Each amount is written with two decimals, so 100.5 becomes 100.50 and 250 becomes
        ' 250.00.
        Assert.Equal({"100.50", "250.00"}, values("InstdAmt"))
        Assert.All(document.Descendants(ns + "InstdAmt"), Sub(amount) Assert.Equal("EUR", amount.@Ccy))
        ' Two distinct values mean each transfer gets its own end-to-end ID.
        Assert.Equal(2, values("EndToEndId").Distinct.Count)
    End Sub

    <Fact>
    Public Sub APSWritesItsFileHeaderAndAPain00100103Document()
        Using host As New HostedPlugin(GetType(APS_EPayments.APS))
            Assert.True(host.Pay())

            Assert.Equal(Path.Combine(host.Folder, "REF001.xml"), host.Payments.EPaymentFile.FullName)
            Dim file = XElement.Load(host.Payments.EPaymentFile.FullName)
            ' The header values come in element order. TstCode "P" comes from ProductionSystem,
            ' and CustCode and CBC both come from CorporateBusinessCode "1234".
            Assert.Equal({"APSBMTMT", "1234", "REF001", "SCT", "I", "P", "1234"}, file.<FileHdr>.Elements.Select(Function(e) e.Value))
            ' The Document sits in the pain.001.001.03 namespace inside a PainSCTfh root that has
            ' no namespace.
            Dim document = file.<p3:Document>.Single
            Assert.Equal($"PAIN001-771234{Date.Now:yyyyMMdd}001", document...<p3:MsgId>.Value)
            Assert.Equal("PMT-001", document...<p3:PmtInfId>.Value)
            ' APS keeps each line's own Ustrd, unlike BOV, which puts the Reference text in every
            ' line.
            Assert.Equal({"Salary EMP 1", "Salary EMP 2"}, document...<p3:Ustrd>.Select(Function(e) e.Value))
            AssertPayments(document, "APSBMTMT")
        End Using
    End Sub

    <Fact>
    Public Sub BOVWritesAPain00100103File()
        Using host As New HostedPlugin(GetType(BOV_EPayments.BOV))
            Assert.True(host.Pay())

            Assert.Equal(host.Written, host.Payments.EPaymentFile.FullName)
            Dim document = XElement.Load(host.Written)
            ' The file name is the upper-cased subscriber ID, then the MsgId written inside the
            ' document.
            Assert.Equal($"BOVSUB-{document...<p3:MsgId>.Value}.xml", Path.GetFileName(host.Written))
            Assert.Equal("BOVSUB", document...<p3:InitgPty>.<p3:Id>.<p3:OrgId>.<p3:Othr>.<p3:Id>.Value)
            Assert.Equal("1 Merchants Street", document...<p3:Dbtr>.<p3:PstlAdr>.<p3:AdrLine>.Value)
            ' BOV drops the space from the InstrId, so "EMP 1" becomes "EMP1".
            Assert.Equal({"EMP1", "EMP2"}, document...<p3:InstrId>.Select(Function(e) e.Value))
            Assert.Equal({"ESPP", "ESPP"}, document...<p3:Purp>.<p3:Cd>.Select(Function(e) e.Value))
            Assert.Equal({"Salary 12/2026", "Salary 12/2026"}, document...<p3:Ustrd>.Select(Function(e) e.Value))
            AssertPayments(document, "VALLMTMT")
        End Using
    End Sub

    <Fact>
    Public Sub BOV09WritesAPain00100109File()
        Using host As New HostedPlugin(GetType(BOV_EPayments.BOV09))
            Assert.True(host.Pay())

            Assert.Equal(host.Written, host.Payments.EPaymentFile.FullName)
            Dim document = XElement.Load(host.Written)
            Assert.Equal($"BOVSUB-{document...<p9:MsgId>.Value}.xml", Path.GetFileName(host.Written))
            Assert.Equal("BOVSUB", document...<p9:InitgPty>.<p9:Id>.<p9:OrgId>.<p9:Othr>.<p9:Id>.Value)
            ' In .09 the date is wrapped in Dt. AssertPayments still sees "2026-12-20" because
            ' Value includes the text of children.
            Assert.Equal("2026-12-20", document...<p9:ReqdExctnDt>.<p9:Dt>.Value)
            ' There are three BICFI elements: one for the debtor agent and one per creditor agent.
            Assert.Equal(3, document...<p9:BICFI>.Count)
            Assert.Equal({"Valletta", "Sliema"}, document...<p9:Cdtr>.<p9:PstlAdr>.<p9:TwnNm>.Select(Function(e) e.Value))
            Assert.Equal({"MT", "MT"}, document...<p9:Cdtr>.<p9:PstlAdr>.<p9:Ctry>.Select(Function(e) e.Value))
            Assert.Equal({"SALA", "SALA"}, document...<p9:Purp>.<p9:Cd>.Select(Function(e) e.Value))
            Assert.Equal("1 Merchants Street", document...<p9:Dbtr>.<p9:PstlAdr>.<p9:AdrLine>.Value)
            AssertPayments(document, "VALLMTMT")
        End Using
    End Sub

    <Fact>
    Public Sub HSBCWritesAPain00100102File()
        Using host As New HostedPlugin(GetType(HSBC_EPayments.HSBC))
            Assert.True(host.Pay())

            Assert.Equal(host.Written, host.Payments.EPaymentFile.FullName)
            Dim document = XElement.Load(host.Written)
            Assert.Equal($"HSBCSUB0001-{document...<p2:MsgId>.Value}.xml", Path.GetFileName(host.Written))
            ' In .02 the message element is named pain.001.001.02 instead of CstmrCdtTrfInitn.
            Assert.Single(document.<p2:pain.001.001.02>)
            Assert.Equal("MIXD", document...<p2:Grpg>.Value)
            ' The test expects 32 lowercase hex digits here, not the subscriber ID used by BOV.
            Assert.Matches("^[0-9a-f]{32}$", document...<p2:InitgPty>.<p2:Id>.<p2:OrgId>.<p2:PrtryId>.<p2:Id>.Value)
            Assert.Equal({"EMP 1", "EMP 2"}, document...<p2:InstrId>.Select(Function(e) e.Value))
            AssertPayments(document, "MMEBMTMT")
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub TheSettingsMenuItemShowsTheSettingsAndSavesThem(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            AddHandler host.Plugin.PropertyGridSettings,
                Sub(settings As Object, e As CancelEventArgs)
                    ' The property is set late-bound, so one handler serves every settings class
                    ' that has an IBANNumber.
                    settings.IBANNumber = "MT00EDITED"
                    e.Cancel = False
                End Sub

            host.Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Settings").PerformClick()

            ' Exactly one save is expected. It holds the edit and also the stored SortOrder 7, so
            ' unedited values survive the round trip.
            Assert.Contains("<IBANNumber>MT00EDITED</IBANNumber>", host.Saved.Single)
            Assert.Contains("<SortOrder>7</SortOrder>", host.Saved.Single)
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub CancellingTheSettingsGridSavesNothingAndReloadsTheStoredValues(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            ' The handler leaves Cancel as the plug-in raised it. The test expects no save and the
            ' stored IBAN back, so the edit made to the shown object must not persist.
            AddHandler host.Plugin.PropertyGridSettings, Sub(settings As Object, e As CancelEventArgs) settings.IBANNumber = "MT00EDITED"

            host.Plugin.EditSettings()

            Assert.Empty(host.Saved)
            Assert.Equal(HostedPlugin.DebtorIBAN, host.Payments.IBAN)
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub APluginShowsTheHostItsNameLogoAndStoredSettings(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            Assert.Equal(host.Plugin.AboutFullName, host.Plugin.Name)
            Assert.Equal(New Size(32, 32), host.Plugin.Logo.Size)
            ' SortOrder and Enabled are read from the stored settings that HostedPlugin answers.
            Assert.Equal(7, host.Plugin.SortOrder)
            Assert.False(host.Plugin.Enabled)
            Assert.Equal(HostedPlugin.DebtorIBAN, host.Payments.IBAN)
            Assert.Equal(host.BankBIC, host.Payments.BIC)
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub AHeaderBICThePluginDoesNotTakeThrows(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            ' The message must quote the rejected BIC, and nothing may be written before the check
            ' fails.
            Dim e = Assert.Throws(Of J2.J2Errors.myAppException)(Function() host.Pay(HostedPlugin.PaymentData("XXXXMTMT")))
            Assert.Contains("'XXXXMTMT'", e.Message)
            Assert.Empty(Directory.GetFiles(host.Folder))
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub NoPaymentDataReturnsTrueAndWritesNothing(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            ' No payment data counts as success and writes no file.
            Assert.True(host.Pay(Nothing))
            Assert.Empty(Directory.GetFiles(host.Folder))
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub AMissingDestinationFolderReturnsFalse(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            ' The destination inside the stored XML is pointed at a subfolder that does not exist.
            ' The plug-in must then return False instead of throwing.
            host.Stored = host.Stored.Replace(host.Folder, Path.Combine(host.Folder, "missing"))
            Assert.False(host.Pay())
        End Using
    End Sub

    <Theory, InlineData(GetType(BOV_EPayments.BOV)), InlineData(GetType(BOV_EPayments.BOV09))>
    Public Sub BOVWithoutAReferenceWritesQuestionMarks(pluginType As Type)
        Using host As New HostedPlugin(pluginType)
            Dim data = HostedPlugin.PaymentData("VALLMTMT")
            ' With Reference removed, every Ustrd is expected to read "??".
            data.<Reference>.Remove()
            Assert.True(host.Pay(data))
            Assert.All(XElement.Load(host.Written).Descendants.Where(Function(e) e.Name.LocalName = "Ustrd"), Sub(e) Assert.Equal("??", e.Value))
        End Using
    End Sub

    <Theory, InlineData("Adr_TwnNm", "Town Name is blank!"), InlineData("Adr_Ctry", "Country is blank!")>
    Public Sub BOV09RefusesABlankTownOrCountry(element As String, message As String)
        Using host As New HostedPlugin(GetType(BOV_EPayments.BOV09))
            Dim data = HostedPlugin.PaymentData("VALLMTMT")
            ' A blank element on the last line and a removed one must both give the same message.
            data.<Line>.Last.Element(element).Value = ""
            Assert.Equal(message, Assert.Throws(Of J2.J2Errors.myAppException)(Function() host.Pay(data)).Message)
            data.<Line>.Last.Element(element).Remove()
            Assert.Equal(message, Assert.Throws(Of J2.J2Errors.myAppException)(Function() host.Pay(data)).Message)
        End Using
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub APluginWithNoSettingsHandlerThrows(pluginType As Type)
        Dim plugin = CType(Activator.CreateInstance(pluginType), IBSPI.iEPayments)
        ' Assert.Throws matches the exact type, so the plug-in must throw a plain Exception, not a
        ' subclass.
        Assert.Equal("Event 'SettingsAction' is not handled!", Assert.Throws(Of Exception)(Function() plugin.GenerateEPaymentFile).Message)
    End Sub

    <Theory, MemberData(NameOf(Plugins))>
    Public Sub AHostThatAnswersNoSettingsMakesThePluginThrow(pluginType As Type)
        ' With Stored set to Nothing, every GetSetting is answered with Nothing. Paying and
        ' reading SortOrder must then fail with two different messages.
        Using host As New HostedPlugin(pluginType) With {.Stored = Nothing}
            Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() host.Pay()).Message)
            Assert.Equal("Settings values could not be deserialized!", Assert.Throws(Of Exception)(Function() host.Plugin.SortOrder).Message)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRefuseASortOrderOver99()
        Dim aps As New APS_EPayments.clsPluginSettings, bov As New BOV_EPayments.clsPluginSettings
        Dim hsbc As New HSBC_EPayments.clsPluginSettings With {.SortOrder = 99}
        ' 100 must be refused on each settings class.
        Assert.Throws(Of Exception)(Sub() aps.SortOrder = 100)
        Assert.Throws(Of Exception)(Sub() bov.SortOrder = 100)
        Assert.Throws(Of Exception)(Sub() hsbc.SortOrder = 100)
        ' The failed set of 100 must leave the earlier 99 in place.
        Assert.Equal(99, hsbc.SortOrder)
    End Sub

    <Fact>
    Public Sub SubscriberIDIsUpperCasedAndOfTheBanksLength()
        ' The BOV subscriber ID takes six characters and the HSBC one eleven. Both are upper-cased
        ' on set.
        Dim bov As New BOV_EPayments.clsPluginSettings With {.SubscriberID = "abc123"}
        Dim hsbc As New HSBC_EPayments.clsPluginSettings With {.SubscriberID = "abcdefghi12"}
        Assert.Equal("ABC123", bov.SubscriberID)
        Assert.Equal("ABCDEFGHI12", hsbc.SubscriberID)
        Assert.Throws(Of FormatException)(Sub() bov.SubscriberID = "ABC1234")
        ' A hyphen is refused like a wrong length, with a FormatException.
        Assert.Throws(Of FormatException)(Sub() bov.SubscriberID = "ABC-12")
        Assert.Throws(Of FormatException)(Sub() hsbc.SubscriberID = "ABC123")
    End Sub

    <Fact>
    Public Sub CorporateBusinessCodeRefusesNothing()
        ' An empty string is accepted, but Nothing is refused.
        Dim settings As New APS_EPayments.clsPluginSettings With {.CorporateBusinessCode = ""}
        Assert.Throws(Of FormatException)(Sub() settings.CorporateBusinessCode = Nothing)
    End Sub

End Class

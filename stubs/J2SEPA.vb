' Stand-in for the J2SEPA library, which no registry serves: it writes the ISO 20022 customer credit
' transfer initiation (pain.001) that the plug-ins fill in. One writer serves the versions
' pain.001.001.02, .03 and .09, each in its own namespace and with its own element names.
Imports System.Globalization

Namespace J2SEPA

    ''' <summary>One credit transfer: CdtTrfTxInf.</summary>
    Public Class CreditTransfer
        Public Enum enumPurposeCategoryCodes
            espp
            SALA
        End Enum

        Public Property InstrId As String
        Public Property EndToEndId As String
        Public Property InstdAmt As Decimal
        Public Property BIC As String
        Public Property Nm As String
        Public Property IBAN As String
        Public Property Ustrd As String
        Public Property Adr_TwnNm As String
        Public Property Adr_Ctry As String
        ''' <summary>Purp/Cd, left out when not set.</summary>
        Public Property PurposeCategory As enumPurposeCategoryCodes?

        Friend Function ToXml(version As Integer) As XElement
            Return <CdtTrfTxInf>
                       <PmtId>
                           <%= If(InstrId Is Nothing, Nothing, <InstrId><%= InstrId %></InstrId>) %>
                           <EndToEndId><%= EndToEndId %></EndToEndId>
                       </PmtId>
                       <Amt><InstdAmt Ccy="EUR"><%= Amount(InstdAmt) %></InstdAmt></Amt>
                       <CdtrAgt><FinInstnId><%= BICElement(version, BIC) %></FinInstnId></CdtrAgt>
                       <Cdtr>
                           <Nm><%= Nm %></Nm>
                           <%= If(Adr_TwnNm Is Nothing AndAlso Adr_Ctry Is Nothing, Nothing,
                               <PstlAdr><TwnNm><%= Adr_TwnNm %></TwnNm><Ctry><%= Adr_Ctry %></Ctry></PstlAdr>) %>
                       </Cdtr>
                       <CdtrAcct><Id><IBAN><%= IBAN %></IBAN></Id></CdtrAcct>
                       <%= If(PurposeCategory Is Nothing, Nothing, <Purp><Cd><%= PurposeCategory.ToString.ToUpperInvariant %></Cd></Purp>) %>
                       <%= If(Ustrd Is Nothing, Nothing, <RmtInf><Ustrd><%= Ustrd %></Ustrd></RmtInf>) %>
                   </CdtTrfTxInf>
        End Function
    End Class

    ''' <summary>One payment from the debtor's account: PmtInf.</summary>
    Public Class PaymentInformation
        Public Property PmtInfId As String
        Public Property BtchBookg As Boolean
        Public Property ReqdExctnDt As Date
        Public Property Nm As String
        Public Property IBAN As String
        Public Property BIC As String
        ''' <summary>The debtor's address line.</summary>
        Public Property AdrLine1 As String
        Public ReadOnly Property CdtTrfTxInfList As New List(Of CreditTransfer)

        Friend Function ToXml(version As Integer) As XElement
            Dim dt = ReqdExctnDt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            ' pain.001.001.02 keeps batch booking and the totals in the group header only.
            Return <PmtInf>
                       <PmtInfId><%= PmtInfId %></PmtInfId>
                       <PmtMtd>TRF</PmtMtd>
                       <%= If(version = 2, Nothing, <BtchBookg><%= BtchBookg %></BtchBookg>) %>
                       <%= If(version = 2, Nothing, Totals(CdtTrfTxInfList)) %>
                       <PmtTpInf><SvcLvl><Cd>SEPA</Cd></SvcLvl></PmtTpInf>
                       <%= If(version = 9, <ReqdExctnDt><Dt><%= dt %></Dt></ReqdExctnDt>, <ReqdExctnDt><%= dt %></ReqdExctnDt>) %>
                       <Dbtr>
                           <Nm><%= Nm %></Nm>
                           <%= If(AdrLine1 Is Nothing, Nothing, <PstlAdr><AdrLine><%= AdrLine1 %></AdrLine></PstlAdr>) %>
                       </Dbtr>
                       <DbtrAcct><Id><IBAN><%= IBAN %></IBAN></Id></DbtrAcct>
                       <DbtrAgt><FinInstnId><%= BICElement(version, BIC) %></FinInstnId></DbtrAgt>
                       <ChrgBr>SLEV</ChrgBr>
                       <%= From t In CdtTrfTxInfList Select t.ToXml(version) %>
                   </PmtInf>
        End Function
    End Class

    ''' <summary>One customer credit transfer initiation message: a pain.001 Document.</summary>
    Public Class CreditTransferMessage
        Public Property MsgId As String
        ''' <summary>The initiating party's name.</summary>
        Public Property Nm As String
        Public ReadOnly Property PmtInfList As New List(Of PaymentInformation)
        Public Property GrpHdr_InitgPty_Id_OrgID_Othr_ID As String
        Public Property SubscriberID As String
        Public Property DestinationDirectoryPath As String

        ''' <summary>The N of pain.001.001.0N.</summary>
        Protected Version As Integer = 3

        ''' <summary>"SubscriberID-MsgId.xml" in DestinationDirectoryPath.</summary>
        Public ReadOnly Property FilePath As String
            Get
                Return IO.Path.Combine(DestinationDirectoryPath, $"{SubscriberID}-{MsgId}.xml")
            End Get
        End Property

        ''' <summary>Writes the file at FilePath; False when it can't.</summary>
        Public Function SaveFile() As Boolean
            Return Save(ToXml(), FilePath)
        End Function

        Friend Function ToXml() As XElement
            Dim txs = PmtInfList.SelectMany(Function(p) p.CdtTrfTxInfList).ToList
            Dim document = <Document>
                               <<%= If(Version = 2, "pain.001.001.02", "CstmrCdtTrfInitn") %>>
                                   <GrpHdr>
                                       <MsgId><%= MsgId %></MsgId>
                                       <CreDtTm><%= Date.Now.ToString("s") %></CreDtTm>
                                       <%= If(Version = 2, <BtchBookg><%= PmtInfList.All(Function(p) p.BtchBookg) %></BtchBookg>, Nothing) %>
                                       <%= Totals(txs) %>
                                       <%= If(Version = 2, <Grpg>MIXD</Grpg>, Nothing) %>
                                       <InitgPty>
                                           <Nm><%= Nm %></Nm>
                                           <%= If(GrpHdr_InitgPty_Id_OrgID_Othr_ID Is Nothing, Nothing,
                                               <Id><OrgId><<%= If(Version = 2, "PrtryId", "Othr") %>><Id><%= GrpHdr_InitgPty_Id_OrgID_Othr_ID %></Id></></OrgId></Id>) %>
                                       </InitgPty>
                                   </GrpHdr>
                                   <%= From p In PmtInfList Select p.ToXml(Version) %>
                               </>
                           </Document>
            Dim ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.0" & Version
            For Each element In document.DescendantsAndSelf
                element.Name = ns + element.Name.LocalName
            Next
            Return document
        End Function
    End Class

    Friend Module Pain001Writer
        Function Amount(value As Decimal) As String
            Return value.ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>pain.001.001.09 names an agent's BIC BICFI.</summary>
        Function BICElement(version As Integer, bic As String) As XElement
            Return New XElement(If(version = 9, "BICFI", "BIC"), bic)
        End Function

        Function Totals(txs As List(Of CreditTransfer)) As XElement()
            Return {<NbOfTxs><%= txs.Count %></NbOfTxs>, <CtrlSum><%= Amount(txs.Sum(Function(t) t.InstdAmt)) %></CtrlSum>}
        End Function

        Function Save(root As XElement, path As String) As Boolean
            Try
                root.Save(path)
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Trace.WriteLine($"Could not write '{path}': {ex.Message}", "J2SEPA")
                Return False
            End Try
        End Function
    End Module

End Namespace

Namespace J2SEPA.APS

    Public Class CdtTrfTxInf
        Inherits CreditTransfer

        ''' <summary>The creditor agent's BIC.</summary>
        Public Property BankBIC As String
            Get
                Return BIC
            End Get
            Set(value As String)
                BIC = value
            End Set
        End Property
    End Class

    Public Class PmtInf
        Inherits PaymentInformation
    End Class

    ''' <summary>One pain.001.001.03 Document of the APS file.</summary>
    Public Class GrpHdr
        Inherits CreditTransferMessage
    End Class

    ''' <summary>The APS file: the bank's file header, then one pain.001.001.03 Document per GrpHdr.</summary>
    Public Class PainSCTfh
        Public Property BankBIC As String
        Public Property CustCode As String
        Public Property FileRef As String
        Public Property FileType As String
        Public Property FileIO As String
        Public Property TstCode As String
        Public Property CBC As String
        Public Property DestinationDirectoryPath As String
        Public ReadOnly Property GrpHdrList As New List(Of GrpHdr)

        ''' <summary>"FileRef.xml" in DestinationDirectoryPath.</summary>
        Public ReadOnly Property FilePath As String
            Get
                Return IO.Path.Combine(DestinationDirectoryPath, FileRef & ".xml")
            End Get
        End Property

        ''' <summary>Writes the file at FilePath; False when it can't.</summary>
        Public Function SaveFile() As Boolean
            Dim file = <PainSCTfh>
                           <FileHdr>
                               <BankBIC><%= BankBIC %></BankBIC>
                               <CustCode><%= CustCode %></CustCode>
                               <FileRef><%= FileRef %></FileRef>
                               <FileType><%= FileType %></FileType>
                               <FileIO><%= FileIO %></FileIO>
                               <TstCode><%= TstCode %></TstCode>
                               <CBC><%= CBC %></CBC>
                           </FileHdr>
                           <%= From g In GrpHdrList Select g.ToXml %>
                       </PainSCTfh>
            Return Save(file, FilePath)
        End Function
    End Class

End Namespace

Namespace J2SEPA.BOV

    Public Class CdtTrfTxInf
        Inherits CreditTransfer
    End Class

    Public Class PmtInf
        Inherits PaymentInformation
    End Class

    Public Class CstmrCdtTrfInitn
        Inherits CreditTransferMessage
    End Class

    Public Class CdtTrfTxInf09
        Inherits CreditTransfer
    End Class

    Public Class PmtInf09
        Inherits PaymentInformation
    End Class

    Public Class CstmrCdtTrfInitn09
        Inherits CreditTransferMessage

        Public Sub New()
            Version = 9
        End Sub
    End Class

End Namespace

Namespace J2SEPA.HSBC

    Public Class CdtTrfTxInf
        Inherits CreditTransfer
    End Class

    Public Class PmtInf
        Inherits PaymentInformation
    End Class

    Public Class CstmrCdtTrfInitn
        Inherits CreditTransferMessage

        Public Sub New()
            Version = 2
        End Sub

        ''' <summary>GrpHdr/InitgPty/Id/OrgId/PrtryId/Id, pain.001.001.02's name for Othr.</summary>
        Public Property OrganizationOtherIdentification As String
            Get
                Return GrpHdr_InitgPty_Id_OrgID_Othr_ID
            End Get
            Set(value As String)
                GrpHdr_InitgPty_Id_OrgID_Othr_ID = value
            End Set
        End Property
    End Class

End Namespace

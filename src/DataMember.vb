''' <summary>
''' Declares record layouts as public Structures nested in DataMember, used through qualified names
''' such as DataMember.Items. Each is a flat set of public fields with no methods, constructors or
''' checks, so values are filled and read field by field. Being value types, each is copied whole on
''' assignment or when passed ByVal. A New instance starts with Integer and Double fields at 0,
''' String fields at Nothing and Date fields at Date.MinValue. Acm and WS_Acm share one field list
''' and differ only in the type of Groupcode, and every structure except Order carries an Updated_at
''' Date.
''' </summary>
Public Class DataMember

    ''' <summary>
    ''' Acm has 129 public fields, and as a Structure every assignment, ByVal argument or read of a
    ''' List(Of Acm) element copies all of them. So a statement such as list(i).Name = "x" does not
    ''' compile; a changed copy must be written back with list(i) = copy, while elements of an Acm
    ''' array can be changed in place.
    ''' </summary>
    Public Structure Acm
        Public Code As Integer
        Public Altercode As String
        Public Slcd As String
        ''' <summary>
        ''' Groupcode is an Integer here but a String in WS_Acm, so a value moved from WS_Acm such
        ''' as "12" must be parsed to 12 before it fits. Text that is not a whole number cannot be
        ''' stored here at all.
        ''' </summary>
        Public Groupcode As Integer
        Public Name As String
        Public Type As String
        Public Stax As Double
        Public Status As String
        Public SysRec As String
        Public CreditCard As String
        Public TrimName As String
        Public Address As String
        Public Address1 As String
        Public Address2 As String
        Public Telephone As String
        Public Telephone1 As String
        Public Mobile As String
        Public EMail As String
        Public Creditsale As String
        Public Doctor As Integer
        Public Sman As Integer
        Public Area As Integer
        Public Route As Integer
        Public DLNO As String
        Public LSTNO As String
        Public CSTNO As String
        Public TIN As String
        Public Mday As String
        Public Bday As Integer
        Public Aday As Integer
        Public Sbtype As String
        Public Wr As String
        Public BANK As String
        Public Branch As String
        Public Closed As String
        Public ContactPerson1 As String
        Public ContactPerson2 As String
        Public Contact1Mobile As String
        Public Contact2Mobile As String
        Public PAN As String
        Public WholeSale As String
        Public CrLimit As Double
        Public Remarks As String
        Public CreditCardNo As String
        Public CenttaxDis As String
        Public SeriesLock As String
        Public RnCn As String
        Public RnDis As Double
        Public CnDisB As Double
        Public CnDisE As Double
        Public Panel As String
        Public Flag As String
        Public Margin As Double
        Public Ward As Integer
        Public VatOnBrExp As String
        Public VisitDays As String
        Public BeRateOn As String
        Public NetScm As String
        Public Stocktrf As String
        Public VatonDis As String
        Public SalePur As String
        Public AddScmPer As Double
        Public PurRateInc As String
        Public InvFormat As Integer
        Public RootCode As Integer
        Public MaxOSAmt As Double
        Public MaxInvAmt As Double
        Public MaxOSInv As Double
        Public MValid As String
        Public TaxAfterDis As String
        Public ChqClearType As String
        Public ScmAfterDis As String
        Public SRateMargin As Double
        Public SaleBrExpMsg As String
        Public MaxLimitOn As String
        Public Address3 As String
        Public Address4 As String
        Public Address5 As String
        Public Wrtype As String
        Public TrfAc As String
        Public NOILimit As Integer
        Public MTag As String
        Public MState As Integer
        Public CrLimitLock As Integer
        Public AutoNetRate As String
        Public DLNO1 As String
        Public LorC As String
        Public Dis As Double
        Public Sequence As Double
        Public CCcharges As Double
        Public SRRepl As String
        Public BeRateOnRN As String
        Public BrExpLockAmtPer As Double
        Public BrExpLockAP As String
        Public BrExpLockNoOfInv As Integer
        Public CentCode As Integer
        Public SyncTag As String
        Public TemplateID As Integer
        Public PwdProtect As String
        Public InvExport As String
        Public BEDisV4 As Double
        Public BEDisV12 As Double
        Public InvPrintOrder As String
        Public CostCentre As String
        ''' <summary>
        ''' Date is not nullable, so an unset DLExpiry reads as Date.MinValue (1/1/0001), and
        ''' assigning Nothing gives the same value; "no date" and that date cannot be told apart.
        ''' </summary>
        Public DLExpiry As Date
        Public AbrvName As String
        Public CustID As String
        Public OpDate As Date
        Public CustGroup As Integer
        Public BillRefReq As String
        Public IFSC As String
        Public Name2A2B As String
        Public UPC As String
        Public UserID As String
        Public SyncNo As Integer
        Public Abop_Trf As Double
        Public MiscSettings As String
        Public CompID As Integer
        ''' <summary>
        ''' Group_No is a String kept beside the Integer Groupcode, and nothing in this structure
        ''' ties the two together.
        ''' </summary>
        Public Group_No As String
        Public BranchCode As String
        Public SmCode As String
        Public RouteCode As String
        Public AreaCode As String
        Public Ref As String
        Public SchemeType As String
        Public StateCode As String
        Public GSTNo As String
        Public Updated_at As Date
        ''' <summary>
        ''' ChainUnit is an Integer here and in WS_Acm but a String in Items, so a value passing
        ''' between them needs converting, for example 5 to "5".
        ''' </summary>
        Public ChainUnit As Integer


    End Structure
    ''' <summary>
    ''' WS_Acm repeats Acm's fields by name and in the same order, so a field added to one of the
    ''' two has to be added to the other to keep the layouts parallel.
    ''' </summary>
    Public Structure WS_Acm
        Public Code As Integer
        Public Altercode As String
        Public Slcd As String
        ''' <summary>
        ''' As a String, Groupcode may hold Nothing, "" or non-numeric text, whereas the Integer in
        ''' Acm simply reads 0 when unset.
        ''' </summary>
        Public Groupcode As String
        Public Name As String
        Public Type As String
        Public Stax As Double
        Public Status As String
        Public SysRec As String
        Public CreditCard As String
        Public TrimName As String
        Public Address As String
        Public Address1 As String
        Public Address2 As String
        Public Telephone As String
        Public Telephone1 As String
        Public Mobile As String
        Public EMail As String
        Public Creditsale As String
        Public Doctor As Integer
        Public Sman As Integer
        Public Area As Integer
        Public Route As Integer
        Public DLNO As String
        Public LSTNO As String
        Public CSTNO As String
        Public TIN As String
        Public Mday As String
        Public Bday As Integer
        Public Aday As Integer
        Public Sbtype As String
        Public Wr As String
        Public BANK As String
        Public Branch As String
        Public Closed As String
        Public ContactPerson1 As String
        Public ContactPerson2 As String
        Public Contact1Mobile As String
        Public Contact2Mobile As String
        Public PAN As String
        Public WholeSale As String
        Public CrLimit As Double
        Public Remarks As String
        Public CreditCardNo As String
        Public CenttaxDis As String
        Public SeriesLock As String
        Public RnCn As String
        Public RnDis As Double
        Public CnDisB As Double
        Public CnDisE As Double
        Public Panel As String
        Public Flag As String
        Public Margin As Double
        Public Ward As Integer
        Public VatOnBrExp As String
        Public VisitDays As String
        Public BeRateOn As String
        Public NetScm As String
        Public Stocktrf As String
        Public VatonDis As String
        Public SalePur As String
        Public AddScmPer As Double
        Public PurRateInc As String
        Public InvFormat As Integer
        Public RootCode As Integer
        Public MaxOSAmt As Double
        Public MaxInvAmt As Double
        Public MaxOSInv As Double
        Public MValid As String
        Public TaxAfterDis As String
        Public ChqClearType As String
        Public ScmAfterDis As String
        Public SRateMargin As Double
        Public SaleBrExpMsg As String
        Public MaxLimitOn As String
        Public Address3 As String
        Public Address4 As String
        Public Address5 As String
        Public Wrtype As String
        Public TrfAc As String
        Public NOILimit As Integer
        Public MTag As String
        Public MState As Integer
        Public CrLimitLock As Integer
        Public AutoNetRate As String
        Public DLNO1 As String
        Public LorC As String
        Public Dis As Double
        Public Sequence As Double
        Public CCcharges As Double
        Public SRRepl As String
        Public BeRateOnRN As String
        Public BrExpLockAmtPer As Double
        Public BrExpLockAP As String
        Public BrExpLockNoOfInv As Integer
        Public CentCode As Integer
        Public SyncTag As String
        Public TemplateID As Integer
        Public PwdProtect As String
        Public InvExport As String
        Public BEDisV4 As Double
        Public BEDisV12 As Double
        Public InvPrintOrder As String
        Public CostCentre As String
        Public DLExpiry As Date
        Public AbrvName As String
        Public CustID As String
        Public OpDate As Date
        Public CustGroup As Integer
        Public BillRefReq As String
        Public IFSC As String
        Public Name2A2B As String
        Public UPC As String
        Public UserID As String
        Public SyncNo As Integer
        Public Abop_Trf As Double
        Public MiscSettings As String
        Public CompID As Integer
        Public Group_No As String
        Public BranchCode As String
        Public SmCode As String
        Public RouteCode As String
        Public AreaCode As String
        Public Ref As String
        Public SchemeType As String
        Public StateCode As String
        Public GSTNo As String
        Public Updated_at As Date
        Public ChainUnit As Integer


    End Structure
    ''' <summary>
    ''' AcmExtra has its own Code and Slcd with the same names and types as in Acm, but no field
    ''' here links an AcmExtra value to a particular Acm value; matching them is left to whatever
    ''' fills both.
    ''' </summary>
    Public Structure AcmExtra
        Public Code As Integer
        Public Slcd As String
        Public Cnsettlement As Integer
        Public NarcoLicence As String
        Public ShortExpMonth As Integer
        Public CustCat As Integer
        Public MICRCode As String
        ''' <summary>
        ''' PIN is an Integer, so leading zeros are not kept: text "012345" stored here reads back
        ''' as 12345.
        ''' </summary>
        Public PIN As Integer
        Public Updated_at As Date
        Public CCAltercode As String
        Public BankChg As Double
        Public ReOrderDays As Integer
        Public GSTType As String

    End Structure
    ''' <summary>
    ''' Company reuses names seen in Acm but not always their types: InvPrintOrder is an Integer
    ''' here and a String in Acm and WS_Acm. The same name across structures therefore does not
    ''' guarantee a direct assignment will compile under Option Strict On.
    ''' </summary>
    Public Structure Company
        Public Code As Integer
        Public Altercode As String
        Public Name As String
        Public Shortname As String
        Public Address As String
        Public Address1 As String
        Public Address2 As String
        Public Telephone As String
        Public Telephone1 As String
        Public Ptax As Double
        Public Psc As Double
        Public ContactPerson1 As String
        Public ContactPerson2 As String
        Public Contact1Mobile As String
        Public Contact2Mobile As String
        Public Email As String
        Public Status As String
        ''' <summary>
        ''' Expiry is a String here, while dates elsewhere in this class such as RateDiffCNdt and
        ''' Items.Vdt are Date, so comparing it with those needs parsing first.
        ''' </summary>
        Public Expiry As String
        Public Dori As String
        Public Generic As String
        Public SCDis As String
        Public Ssc As Double
        Public Stax As Double
        Public Addsc As String
        Public TrimName As String
        Public InvPrintOrder As Integer
        Public FDisP As Double
        Public VAT As Double
        Public Inclusive As String
        Public SaleDisOnTR As String
        Public SeriesLock As String
        Public BrExpLock As Integer
        Public MTag As String
        Public MinGP As Double
        Public SyncTag As String
        Public RateDiffCNdt As Date
        Public PwdProtect As String
        Public LockAIOCD As String
        Public LockIMS As String
        Public Dis As Double
        Public DisFM As String
        Public CompGroup As Integer
        Public LockBilling As String
        Public Gdn As Integer
        Public Website As String
        Public MailSchedule As String
        Public DivWiseMail As String
        Public SyncIdMod As Integer
        Public BoxConv As String
        Public SuppCode As Integer
        Public MaxDueLimit As Double
        Public SyncNo As Integer
        Public MinPurMargin As Double
        Public Flag As String
        Public Updated_at As Date


    End Structure
    ''' <summary>
    ''' CompList holds two Integer codes, Acno and CompCode, and no field or check here requires
    ''' either to match a Code in another structure.
    ''' </summary>
    Public Structure CompList
        Public Acno As Integer
        Public Rating As String
        Public CompCode As Integer
        Public Dori As String
        Public PO As String
        Public POTemp As String
        Public Altercode As String
        Public Updated_at As Date

    End Structure
    ''' <summary>
    ''' Items has 96 public fields, so the copy-on-assignment cost and the write-back rule described
    ''' for Acm apply here as well.
    ''' </summary>
    Public Structure Items
        Public Code As Integer
        Public Barcode As String
        Public Name As String
        ''' <summary>
        ''' Compcode and Compname are stored side by side, and changing one field never updates the
        ''' other, so the two can disagree unless whoever fills the structure sets both.
        ''' </summary>
        Public Compcode As Integer
        Public Compname As String
        Public Pack As String
        Public Unit As Integer
        Public Expiry As String
        Public Generic As String
        Public Saltcode As Integer
        ''' <summary>
        ''' Prate, Srate, Mrp and the other rates are Double, which holds values such as 0.1 only
        ''' approximately. For example 0.1 + 0.2 does not equal 0.3 exactly, so equality tests on
        ''' these fields need a tolerance or rounding.
        ''' </summary>
        Public Prate As Double
        ''' <summary>
        ''' Scm1 and Scm2 are Integer while Sscm1 and Sscm2 are Double. Under Option Strict Off,
        ''' assigning 2.5 to Scm1 rounds to even and stores 2, and under Option Strict On the
        ''' assignment needs an explicit conversion.
        ''' </summary>
        Public Scm1 As Integer
        Public Scm2 As Integer
        Public Srate As Double
        Public Saletype As Integer
        Public Wsrate As Double
        Public Costrate As Double
        Public Status As String
        Public Vdt As Date
        Public Splrate As Double
        Public Mrp As Double
        Public Box As Double
        Public Sscm1 As Double
        Public FDis As String
        Public Sscm2 As Double
        Public FDisP As Double
        Public TrimName As String
        Public PresReq As String
        Public VAT As Double
        Public Margin As Double
        Public ItemCat As Integer
        Public MinQty As Integer
        Public MaxQty As Integer
        Public ItCase As Integer
        Public TRate As Double
        Public Pic As String
        Public TaxonMrp As String
        Public ScmPer As Double
        Public IWeight As Double
        Public VATonSrate As String
        Public UnitType As Integer
        Public DisContinue As String
        Public MfgBy As String
        Public MinGP As Double
        Public LockScm As String
        Public FullName As String
        Public CostWFQ As Double
        Public AbrvName As String
        Public UPCCode As String
        Public RackNo As String
        Public SBU As Integer
        Public LockBilling As String
        Public CompUPC As String
        Public ItemType As String
        Public UserID As String
        Public Name1 As String
        Public Name2 As String
        Public Name3 As String
        Public Name4 As String
        Public Name5 As String
        Public Flag As String
        Public IucCode As Integer
        Public ItemGroup As Integer
        Public MiscSettings As String
        Public ModDt As Date
        Public RopCode As String
        Public ItBarcode As String
        Public SBU1 As Integer
        Public SuppCode As Integer
        Public Substitute As String
        Public Updated_at As Date
        Public SCode As String
        Public HSNCode As String
        Public IGST As Double
        Public CGST As Double
        Public SGST As Double
        ''' <summary>
        ''' Strength belongs with Saltcode, and Saltcode1/Strength1 through Saltcode5/Strength5
        ''' follow, giving six salt slots as separate fields rather than an array. Code that walks
        ''' them must name each pair, and an unused slot reads Saltcode 0 and Strength Nothing.
        ''' </summary>
        Public Strength As String
        Public Saltcode1 As Integer
        Public Strength1 As String
        Public Saltcode2 As Integer
        Public Strength2 As String
        Public Saltcode3 As Integer
        Public Strength3 As String
        Public Saltcode4 As Integer
        Public Strength4 As String
        Public Saltcode5 As Integer
        Public Strength5 As String
        Public MaxInvQty As Integer
        ''' <summary>
        ''' ScmFrom and ScmTo default to Date.MinValue when unset. A check such as today &gt;=
        ''' ScmFrom AndAlso today &lt;= ScmTo is therefore False for an unset pair, since both ends
        ''' are 1/1/0001.
        ''' </summary>
        Public ScmFrom As Date
        Public ScmTo As Date
        Public CurrentScm As String
        ''' <summary>
        ''' ChainUnit is a String here, unlike the Integer of the same name in Acm and WS_Acm.
        ''' </summary>
        Public ChainUnit As String
        Public CompAltercode As String
        Public CatAltercode As String
        Public DefSaleOnMrpLess As String
        Public OneMgCode As String


    End Structure
    ''' <summary>
    ''' Salt, GroupMst and CompanyGrp are small layouts that each pair an Integer Code with Name,
    ''' Altercode and TrimName Strings plus an Updated_at stamp.
    ''' </summary>
    Public Structure Salt
        Public Code As Integer
        Public Name As String
        Public Altercode As String
        Public TrimName As String
        Public PresReq As String
        Public Status As String
        Public SaltType As String
        Public Flag As String
        Public Updated_at As Date

    End Structure
    Public Structure GroupMst
        Public Code As Integer
        Public Altercode As String
        Public Name As String
        Public TrimName As String
        Public Updated_at As Date
        ''' <summary>
        ''' Under is an Integer that reads 0 when never set, so an explicit 0 and an unset value
        ''' look the same, and nothing here requires it to match another GroupMst's Code.
        ''' </summary>
        Public Under As Integer

    End Structure
    ''' <summary>
    ''' FifoDet has no Code field, and its three scheme pairs (Scm1/Scm2, Ascm1/Ascm2, Bscm1/Bscm2)
    ''' are all Integer, so fractional values cannot be held here, unlike the Double Sscm1 and Sscm2
    ''' in Items.
    ''' </summary>
    Public Structure FifoDet
        Public Itemc As Integer
        Public Batch As String
        Public Psrlno As Integer
        Public Scm1 As Integer
        Public Scm2 As Integer
        Public Ascm1 As Integer
        Public Ascm2 As Integer
        Public Bscm1 As Integer
        Public Bscm2 As Integer
        Public Updated_at As Date

    End Structure
    Public Structure CompanyGrp
        Public Code As Integer
        Public Name As String
        Public Altercode As String
        Public TrimName As String
        Public Weblogin As String
        Public Updated_at As Date

    End Structure
    ''' <summary>
    ''' Master holds Under and LockDate alongside four Double amounts (MonthlyTarget, Commission,
    ''' FldDec1, FldDec2); LockDate reads as 1/1/0001 when unset, like every other Date in this
    ''' class.
    ''' </summary>
    Public Structure Master
        Public Code As Integer
        Public Name As String
        Public TrimName As String
        Public Altercode As String
        Public Slcd As String
        Public Address As String
        Public Address1 As String
        Public Address2 As String
        Public Telephone As String
        Public Telephone1 As String
        Public Mobile As String
        Public Email As String
        Public Status As String
        Public Transport As String
        Public LockDate As Date
        Public Under As Integer
        Public BranchCode As String
        Public MasterType As String
        Public MonthlyTarget As Double
        Public Commission As Double
        Public FldDec1 As Double
        Public FldDec2 As Double
        Public Updated_at As Date
        Public IGST As Double
        Public CGST As Double
        Public SGST As Double


    End Structure
    ''' <summary>
    ''' Order is the only structure without an Updated_at stamp and has no Code field. OrdQty is a
    ''' Double, so fractional quantities such as 1.5 are accepted, and OrderNo is an Integer limited
    ''' to 2,147,483,647.
    ''' </summary>
    Public Structure Order
        Public SenderUnit As String
        Public OrderNo As Integer
        Public Odt As Date
        Public Barcode As String
        Public OrdQty As Double
        Public Mrp As Double
        Public Rate As Double

    End Structure
    Public Structure STNDRecon

        ''' <summary>
        ''' Every STNDRecon field except Updated_at is a String, so Vdt, Vno and Amt compare as
        ''' text: "100" sorts before "20" and "9.5" after "10". Date or numeric work on them needs
        ''' parsing first, and Nothing or "" must be expected.
        ''' </summary>
        Public SenderUnit As String
        Public ReceiverUnit As String
        Public Vtype As String
        Public Vdt As String
        Public Vno As String
        Public Amt As String
        Public SuppName As String
        Public Updated_at As Date

    End Structure
End Class

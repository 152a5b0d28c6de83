-- BranchSchema.sql: the branch database (SQL Server) in its plainest form, for the program and its
-- tests: only the tables and columns that FrmSync reads or writes, all nullable, no keys or indexes.
create table modulename (mCaption nvarchar(100) null, Dt1 datetime null, Str1 nvarchar(255) null,
 mValue nvarchar(255) null);
create table control (SyncNameHO nvarchar(100) null, Ptype nvarchar(100) null, AdminPanelCode int null,
 BranchCode nvarchar(100) null, MaxOrdNo int null);
create table tpsettings (TPName nvarchar(100) null, WebSync nvarchar(255) null);
create table ldgr (Type nvarchar(100) null, Wr nvarchar(100) null);
create table acm (Code int null, Altercode nvarchar(100) null, Slcd nvarchar(100) null, Groupcode int null,
 Name nvarchar(100) null, Type nvarchar(100) null, Stax float null, Status nvarchar(100) null,
 SysRec nvarchar(100) null, CreditCard nvarchar(100) null, TrimName nvarchar(100) null, Address nvarchar(100) null,
 Address1 nvarchar(100) null, Address2 nvarchar(100) null, Telephone nvarchar(100) null,
 Telephone1 nvarchar(100) null, Mobile nvarchar(100) null, EMail nvarchar(100) null, Creditsale nvarchar(100) null,
 Sman int null, Area int null, Route int null, DLNO nvarchar(100) null, LSTNO nvarchar(100) null,
 CSTNO nvarchar(100) null, TIN nvarchar(100) null, Mday nvarchar(100) null, Bday int null, Aday int null,
 Sbtype nvarchar(100) null, Wr nvarchar(100) null, Bank nvarchar(100) null, Branch nvarchar(100) null,
 Closed nvarchar(100) null, ContactPerson1 nvarchar(100) null, ContactPerson2 nvarchar(100) null,
 Contact1Mobile nvarchar(100) null, Contact2Mobile nvarchar(100) null, PAN nvarchar(100) null,
 WholeSale nvarchar(100) null, CrLimit float null, Remarks nvarchar(255) null, CreditCardNo nvarchar(100) null,
 CenttaxDis nvarchar(100) null, SeriesLock nvarchar(100) null, RnCn nvarchar(100) null, RnDis float null,
 CnDisB float null, CnDisE float null, Panel nvarchar(100) null, Flag nvarchar(100) null, Margin float null,
 Ward int null, VatOnBrExp nvarchar(100) null, VisitDays nvarchar(100) null, BeRateOn nvarchar(100) null,
 NetScm nvarchar(100) null, Stocktrf nvarchar(100) null, VatonDis nvarchar(100) null, SalePur nvarchar(100) null,
 AddScmPer float null, PurRateInc nvarchar(100) null, InvFormat int null, RootCode int null, MaxOSAmt float null,
 MaxInvAmt float null, MaxOSInv float null, MValid nvarchar(100) null, TaxAfterDis nvarchar(100) null,
 ChqClearType nvarchar(100) null, ScmAfterDis nvarchar(100) null, SRateMargin float null,
 SaleBrExpMsg nvarchar(100) null, MaxLimitOn nvarchar(100) null, Address3 nvarchar(100) null,
 Address4 nvarchar(100) null, Address5 nvarchar(100) null, Wrtype nvarchar(100) null, TrfAc nvarchar(100) null,
 NOILimit int null, MTag nvarchar(100) null, CrLimitLock int null, AutoNetRate nvarchar(100) null,
 DLNO1 nvarchar(100) null, LorC nvarchar(100) null, Dis float null, Sequence float null, CCcharges float null,
 SRRepl nvarchar(100) null, BeRateOnRN nvarchar(100) null, BrExpLockAmtPer float null, BrExpLockAP nvarchar(100) null,
 BrExpLockNoOfInv int null, CentCode int null, SyncTag nvarchar(100) null, TemplateID int null,
 PwdProtect nvarchar(100) null, InvExport nvarchar(100) null, InvPrintOrder nvarchar(100) null,
 CostCentre nvarchar(100) null, DLExpiry datetime null, AbrvName nvarchar(100) null, CustID nvarchar(100) null,
 OpDate datetime null, CustGroup int null, BillRefReq nvarchar(100) null, IFSC nvarchar(100) null,
 Name2A2B nvarchar(100) null, UPC nvarchar(100) null, UserID nvarchar(100) null, SyncNo int null, Abop_Trf float null,
 MiscSettings nvarchar(255) null, CompID int null, Group_No nvarchar(100) null, BranchCode nvarchar(100) null,
 HOCode int null, StateCode nvarchar(100) null, Ref nvarchar(100) null, SchemeType nvarchar(100) null,
 GSTNo nvarchar(100) null, DisOnTSR nvarchar(100) null, TaxRetInv nvarchar(100) null, Add_Tsr nvarchar(100) null,
 DisOnexcise nvarchar(100) null, ScmDec nvarchar(100) null, DisAfterHScm nvarchar(100) null, Dori nvarchar(100) null,
 Discharge nvarchar(100) null, OneMgCode nvarchar(100) null, CentralCode nvarchar(100) null);
create table acmextra (Code int null, Slcd nvarchar(100) null, HoCode int null, CentralCode nvarchar(100) null,
 Cnsettlement int null, NarcoLicence nvarchar(100) null, ShortExpMonth int null, CustCat int null,
 MICRCode nvarchar(100) null, PIN int null, BankChg float null, ReOrderDays int null, GSTType nvarchar(100) null,
 AppDt nvarchar(100) null, Aadhar nvarchar(100) null);
create table master (Code int null, Name nvarchar(100) null, TrimName nvarchar(100) null,
 Altercode nvarchar(100) null, Slcd nvarchar(100) null, Address nvarchar(100) null, Address1 nvarchar(100) null,
 Address2 nvarchar(100) null, Telephone nvarchar(100) null, Telephone1 nvarchar(100) null, Mobile nvarchar(100) null,
 Email nvarchar(100) null, Status nvarchar(100) null, Transport nvarchar(100) null, LockDate datetime null,
 Under int null, BranchCode nvarchar(100) null, MasterType nvarchar(100) null, HOcode int null,
 MonthlyTarget float null, Commission float null, FldDec1 float null, FldDec2 float null, SyncTag nvarchar(100) null,
 IGST float null, CGST float null, SGST float null);
create table company (Code int null, Altercode nvarchar(100) null, Name nvarchar(100) null,
 Shortname nvarchar(100) null, Address nvarchar(100) null, Address1 nvarchar(100) null, Address2 nvarchar(100) null,
 Telephone nvarchar(100) null, Telephone1 nvarchar(100) null, Ptax float null, Psc float null,
 ContactPerson1 nvarchar(100) null, ContactPerson2 nvarchar(100) null, Contact1Mobile nvarchar(100) null,
 Contact2Mobile nvarchar(100) null, Email nvarchar(100) null, Status nvarchar(100) null, Expiry nvarchar(100) null,
 Dori nvarchar(100) null, Generic nvarchar(100) null, SCDis nvarchar(100) null, Ssc float null, Stax float null,
 Addsc nvarchar(100) null, TrimName nvarchar(100) null, InvPrintOrder int null, FDisP float null, VAT float null,
 Inclusive nvarchar(100) null, SaleDisOnTR nvarchar(100) null, SeriesLock nvarchar(100) null, BrExpLock int null,
 MTag nvarchar(100) null, MinGP float null, SyncTag nvarchar(100) null, RateDiffCNdt datetime null,
 PwdProtect nvarchar(100) null, LockAIOCD nvarchar(100) null, LockIMS nvarchar(100) null, Dis float null,
 DisFM nvarchar(100) null, CompGroup int null, LockBilling nvarchar(100) null, Gdn int null,
 Website nvarchar(255) null, MailSchedule nvarchar(100) null, DivWiseMail nvarchar(100) null, SyncIdMod int null,
 BoxConv nvarchar(100) null, SuppCode int null, MaxDueLimit float null, SyncNo int null, MinPurMargin float null,
 Flag nvarchar(100) null);
create table companygroup (Code int null, Name nvarchar(100) null, Altercode nvarchar(100) null,
 TrimName nvarchar(100) null, Weblogin nvarchar(100) null, SyncTag nvarchar(100) null);
create table groupmst (Code int null, Altercode nvarchar(100) null, Name nvarchar(100) null,
 TrimName nvarchar(100) null, Under int null, SyncTag nvarchar(100) null);
create table salt (Code int null, Name nvarchar(100) null, Altercode nvarchar(100) null, TrimName nvarchar(100) null,
 PresReq nvarchar(100) null, Status nvarchar(100) null, SaltType nvarchar(100) null, Flag nvarchar(100) null,
 SyncTag nvarchar(100) null, TaxExempted nvarchar(100) null);
create table item (Code int null, Barcode nvarchar(100) null, Name nvarchar(100) null, Compcode int null,
 Compname nvarchar(100) null, Pack nvarchar(100) null, Unit int null, Expiry nvarchar(100) null,
 Generic nvarchar(100) null, Saltcode int null, Prate float null, Scm1 int null, Scm2 int null, Srate float null,
 Saletype int null, Wsrate float null, Costrate float null, Status nvarchar(100) null, Vdt datetime null,
 Splrate float null, Mrp float null, Box float null, FDis nvarchar(100) null, FDisP float null,
 TrimName nvarchar(100) null, PresReq nvarchar(100) null, VAT float null, Margin float null, ItemCat int null,
 MinQty int null, MaxQty int null, ItCase int null, TRate float null, Pic nvarchar(255) null,
 TaxonMrp nvarchar(100) null, ScmPer float null, IWeight float null, VATonSrate nvarchar(100) null, UnitType int null,
 DisContinue nvarchar(100) null, MfgBy nvarchar(100) null, MinGP float null, LockScm nvarchar(100) null,
 FullName nvarchar(255) null, CostWFQ float null, AbrvName nvarchar(100) null, UPCCode nvarchar(100) null,
 RackNo nvarchar(100) null, SBU int null, LockBilling nvarchar(100) null, CompUPC nvarchar(100) null,
 ItemType nvarchar(100) null, UserID nvarchar(100) null, Name1 nvarchar(100) null, Name2 nvarchar(100) null,
 Name3 nvarchar(100) null, Name4 nvarchar(100) null, Name5 nvarchar(100) null, Flag nvarchar(100) null,
 IucCode int null, ItemGroup int null, MiscSettings nvarchar(255) null, ModDt datetime null,
 RopCode nvarchar(100) null, ItBarcode nvarchar(100) null, SBU1 int null, SuppCode int null,
 Substitute nvarchar(100) null, Division nvarchar(100) null, HSNCode nvarchar(100) null, IGST float null,
 CGST float null, SGST float null, GSTCess float null, Strength nvarchar(100) null, Saltcode1 int null,
 Strength1 nvarchar(100) null, Saltcode2 int null, Strength2 nvarchar(100) null, Saltcode3 int null,
 Strength3 nvarchar(100) null, Saltcode4 int null, Strength4 nvarchar(100) null, Saltcode5 int null,
 Strength5 nvarchar(100) null, MaxInvQty int null, ScmFrom datetime null, ScmTo datetime null,
 CurrentScm nvarchar(100) null, CurrScm1 int null, CurrScm2 int null, DefSaleOnMrpLess nvarchar(100) null,
 ChainUnit nvarchar(100) null, MatchedCodes int null, Inclusive nvarchar(100) null, Defqty nvarchar(100) null,
 BarcodeQty int null);
create table itemextra (Itemc int null);
create table complist (Acno int null, Rating nvarchar(100) null, Compcode int null, Dori nvarchar(100) null,
 PO nvarchar(100) null, POTemp nvarchar(100) null, SyncTag nvarchar(100) null);
create table fifo (Itemc int null, Batch nvarchar(100) null, Bqty float null, SYNCBqty float null, Srate float null,
 Scm1 int null, Scm2 int null, Ascm1 int null, Ascm2 int null, Bscm1 int null, Bscm2 int null);
create table partyrates (Itemc int null, Slcd nvarchar(100) null, Acno int null, Qty1 float null, Rate1 float null,
 Qty2 float null, Rate2 float null, Qty3 float null, Rate3 float null, Periodic nvarchar(100) null,
 Datefrom nvarchar(100) null, Dateto nvarchar(100) null, SyncTag nvarchar(100) null);
create table billost (Acno int null, Sman int null, OsAmtSync int null);
create table salepurchase1 (Vdt datetime null, Vtyp nvarchar(100) null, Vno int null, Acno int null, Amt float null,
 mTime nvarchar(100) null, StndRecon nvarchar(100) null, StndUpDown nvarchar(100) null, StndVno int null,
 Pbillno nvarchar(100) null);
create table porder (Ordno int null, PorderNo int null, Odt datetime null, Slcd nvarchar(100) null, Acno int null,
 Itemc int null, Qty float null, FQty float null, QtyRecd float null, Mrp float null, Rate float null,
 Uid nvarchar(100) null, Tag nvarchar(100) null, Orderdt datetime null, mTime nvarchar(100) null,
 StndRecon nvarchar(100) null);
create table porderupd (Ordno int null, PorderNo int null, Odt datetime null, Acno int null, Uid nvarchar(100) null);
create table pordercount (OrdNo int null, Odt datetime null, Acno int null, SMan int null, Tag nvarchar(100) null,
 Ordtype nvarchar(100) null, mTime nvarchar(100) null, CustOrdNo nvarchar(100) null, DownloadDate datetime null,
 StndRecon nvarchar(100) null);
create table pordersl (Ordno int null, Odt datetime null, Acno int null, Slcd nvarchar(100) null, Itemc int null,
 Qty float null, Rate float null, Mrp float null, OrdValue float null, StndUpDown nvarchar(100) null,
 StndRecon nvarchar(100) null);
create table users (UserName nvarchar(100) null, Pwd nvarchar(100) null, Wr nvarchar(100) null,
 DRights nvarchar(255) null, MRights nvarchar(255) null, DefCashBook nvarchar(100) null, Ref nvarchar(100) null,
 ProgLockTime nvarchar(100) null, MachineName nvarchar(100) null, Status nvarchar(100) null,
 PaymentType nvarchar(100) null, LockAplTrade nvarchar(100) null, Code nvarchar(100) null,
 UnlockTill nvarchar(100) null, Department nvarchar(100) null, PwdDt nvarchar(100) null,
 PwdExpDays nvarchar(100) null, BranchCode nvarchar(100) null, FullName nvarchar(100) null, Add1 nvarchar(100) null,
 Add2 nvarchar(100) null, Add3 nvarchar(100) null, Mobile1 nvarchar(100) null, Mobile2 nvarchar(100) null,
 Email nvarchar(100) null, JoiningDt nvarchar(100) null, LeftDt nvarchar(100) null, SyncTag nvarchar(100) null);
create table security (Code nvarchar(100) null, [Group] nvarchar(100) null, SubGroup nvarchar(100) null,
 [Desc] nvarchar(255) null, SyncTag nvarchar(100) null);
create table securitylevel (Code nvarchar(100) null, UserName nvarchar(100) null, Days nvarchar(100) null,
 Status nvarchar(100) null, SyncTag nvarchar(100) null);

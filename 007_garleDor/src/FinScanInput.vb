Imports garleDor.Attributes
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Interfaces
Imports garleDor.Rules
''' <summary>
''' Input model for the screener scan. Every enum property marked with FinScanCriteriaCategory
''' becomes one filter token in the query address. Signal and View are sent as parameters of their
''' own. Enum member names carry both the query token and the on-screen label, so renaming a member
''' changes what is sent and what is shown.
''' </summary>
Public Class FinScanInput
    Inherits garleDor.Provider.ScannerProviderInput
    Implements ICreateCustomDataFormList
    Implements IGenerateDataFormDisplayRules


    ''' <summary>
    ''' The values skip 1, so this enum must never go through the label or token lookups, which
    ''' treat a value as an index into the member names. It is only compared against the Category of
    ''' each criteria property and against All.
    ''' </summary>
    Public Enum EnumCriteriaGroupType
        ''' <summary>
        ''' Descriptive is the Category carried by the properties from Sector through Price.
        ''' Choosing it puts those properties in the show list and every property tagged Technical
        ''' in the hide list.
        ''' </summary>
        Descriptive = 0
        ''' <summary>
        ''' No member of this enum has the value 1. If Criteria_Group ever held 1, no property's
        ''' Category would equal it, and 1 is not All. GetDataFormDisplayRules would then put every
        ''' criteria property in the hide list.
        ''' </summary>
        Technical = 2
        ''' <summary>
        ''' All must differ from both category values. If All equalled Technical, choosing Technical
        ''' would also pass the All test in GetDataFormDisplayRules, and the Descriptive properties
        ''' would be shown as well.
        ''' </summary>
        All = 3
    End Enum
    ''' <summary>
    ''' GetDataFormDisplayRules reacts to this property's name and to no other. With the default
    ''' All, every criteria property is shown.
    ''' </summary>
    <FormDisplayTrigger()> Public Property Criteria_Group As EnumCriteriaGroupType = EnumCriteriaGroupType.All


    ''' <summary>
    ''' The default is nonzero, so a fresh instance already sends a signal: "&amp;s=ta_topgainers".
    ''' Only the zero member, None all stocks, leaves the signal out.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute()> Public Property Signal As EnumSignal = EnumSignal.enum_tzxqa_s_xx_ta_topgainers_tzxo_Top_Gainers
    ''' <summary>
    ''' These explicit numbers are the codes sent as the v parameter. GetURL appends the enum
    ''' through VB string concatenation, which yields the numeric value rather than the member name.
    ''' Keep the numbers when renaming members.
    ''' </summary>
    Public Enum EnumDataViewType
        ''' <summary>
        ''' GetURL writes the stored code right after "?v=". Valuation gives "?v=121" and Technical
        ''' gives "?v=171", so changing a number here changes the view requested, not just a label.
        ''' </summary>
        Overview = 111
        Valuation = 121
        Financial = 161
        ''' <summary>
        ''' Ownership is declared after Financial but has the smaller code. Anything that lists
        ''' these members by value, such as GetEnumNames or GetEnumValues, orders them Overview,
        ''' Valuation, Ownership, Performance, Financial, Technical rather than in declaration
        ''' order.
        ''' </summary>
        Ownership = 131
        Performance = 141
        Technical = 171
    End Enum
    ''' <summary>
    ''' The default Overview produces "?v=111".
    ''' </summary>
    Public Property View As EnumDataViewType = EnumDataViewType.Overview

    ''' <summary>
    ''' Descriptive criteria. Each default is the Any member, whose value is 0, and GetURL skips
    ''' value 0. An untouched criterion therefore adds nothing to the address.
    ''' </summary>
    <FormSeparator("Descriptive")> <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Sector As EnumSector = EnumSector.enum_tzxqa_f_xx_sec_tzxo_Any
    ''' <summary>
    ''' Choosing NYSE, value 3, adds the token "exch_nyse", and the drop-down shows it as "NYSE".
    ''' The order of the attributes on these lines varies but has no effect, because the code only
    ''' tests whether each attribute is present.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Exchange As EnumExchange = EnumExchange.enum_tzxqa_f_xx__tzxo_Any
    ''' <summary>
    ''' Value 1, labelled "Stocks only ex Funds", sends "ind_stocksonly". Value 3 sends
    ''' "ind_accidenthealthinsurance". The token always comes from the member name before "_tzxo_",
    ''' never from the label.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Industry As EnumIndustry = EnumIndustry.enum_tzxqa_f_xx_ind__tzxo_Any
    ''' <summary>
    ''' Value 1 sends "geo_usa". Value 2 sends "geo_notusa" and is shown as "Foreign ex USA",
    ''' because "_ex_" becomes " ex " in the label.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Country As EnumCountry = EnumCountry.enum_tzxqa_f_xx_geo__tzxo_Any
    ''' <summary>
    ''' Value 7 of EnumMarketCap, "Large over 10bln", sends "cap_largeover". The over and under
    ''' ranges sit after the plain size bands, so their values start above the nano band's 6.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Market_Cap As EnumMarketCap = EnumMarketCap.enum_tzxqa_f_xx_cap__tzxo_Any
    ''' <summary>
    ''' The "Greater_Than" and "pct" codes in these labels are decoded only for display. The tokens
    ''' sent, such as "fa_div_pos", carry no "%" or "&gt;".
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Dividend_Yield As EnumDividendYield = EnumDividendYield.enum_tzxqa_f_xx_fa_div__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Float_Short As EnumFloatShort = EnumFloatShort.enum_tzxqa_f_xx_sh_short__tzxo_Any
    ''' <summary>
    ''' Value 1, shown as "Strong Buy 1", sends "an_recom_strongbuy". The trailing digit belongs to
    ''' the label only, and the token holds no number.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Recommendation As EnumAnalystRecommendations = EnumAnalystRecommendations.enum_tzxqa_f_xx_an_recom__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Options_Short As EnumOptionsShort = EnumOptionsShort.enum_tzxqa_f_xx_sh_opt__tzxo_Any
    ''' <summary>
    ''' Value 1 sends "earningsdate_today". This stem starts directly after "f_xx_", with no "sh_"
    ''' or "ta_" group, and GetFilName needs none.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive), GeneratesCustomListOnDataFormAttribute()> Public Property Earnings_Date As EnumEarningsDate = EnumEarningsDate.enum_tzxqa_f_xx_earningsdate__tzxo_Any
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Average_Volume As EnumAverageVolume = EnumAverageVolume.enum_tzxqa_f_xx_sh_avgvol__tzxo_Any
    ''' <summary>
    ''' The keys follow declaration order, not the threshold order. Value 1 is "Over 10", token
    ''' "sh_relvol_o10", and value 2 is "Over 5".
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Relative_Volume As EnumRelativeVolume = EnumRelativeVolume.enum_tzxqa_f_xx_sh_relvol__tzxo_Any
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Current_Volume As EnumCurrentVolume = EnumCurrentVolume.enum_tzxqa_f_xx_sh_curvol__tzxo_Any
    ''' <summary>
    ''' Value 1 shows "Under $1" and sends "sh_price_u1". The "dollarsign" code exists only in
    ''' labels, so no "$" ever enters the address.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Descriptive)> Public Property Price As EnumPrice = EnumPrice.enum_tzxqa_f_xx_sh_price__tzxo_Any

    ''' <summary>
    ''' Technical criteria. The same rules apply as for the descriptive block: the default Any sends
    ''' nothing, and the Category decides which group shows the property.
    ''' </summary>
    <FormSeparator("Technical"), FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Performance As EnumPerformance = EnumPerformance.enum_tzxqa_f_xx_ta_perf__tzxo_Any
    ''' <summary>
    ''' Value 1 sends "ta_volatility_wo3". It is shown as "Week   Over 3%", with three spaces,
    ''' because its label has three underscores in a row and no collapsing happens.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Technical)> Public Property Volatility As EnumVolatility = EnumVolatility.enum_tzxqa_f_xx_ta_volatility__tzxo_Any
    ''' <summary>
    ''' Value 6 sends "ta_rsi_os30" and is shown as "Oversold 30". The Overbought members hold
    ''' values 1 to 4 and the Oversold members values 5 to 8.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property RSI_14 As EnumRsi = EnumRsi.enum_tzxqa_f_xx_ta_rsi__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Gap As EnumGap = EnumGap.enum_tzxqa_f_xx_ta_gap__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property SMA_20 As EnumSMA20 = EnumSMA20.enum_tzxqa_f_xx_ta_sma20__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property SMA_50 As EnumSMA50 = EnumSMA50.enum_tzxqa_f_xx_ta_sma50__tzxo_Any
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Technical)> Public Property SMA_200 As EnumSMA200 = EnumSMA200.enum_tzxqa_f_xx_ta_sma200__tzxo_Any
    ''' <summary>
    ''' Change and Change_Open have matching option lists but distinct stems, "ta_change_" and
    ''' "ta_changeopen_". Both can be set at once, and each then adds its own token to the f
    ''' parameter.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Change As EnumChange = EnumChange.enum_tzxqa_f_xx_ta_change__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Change_Open As EnumChangeOpen = EnumChangeOpen.enum_tzxqa_f_xx_ta_changeopen__tzxo_Any
    ''' <summary>
    ''' Display(Name) changes only the caption. GetURL and GetDataFormDisplayRules work with p.Name,
    ''' so the show and hide lists contain "Day20HighLow". Renaming the property changes those
    ''' entries, but renaming the caption does not.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), Display(Name:="20 day High/Low"), GeneratesCustomListOnDataFormAttribute()> Public Property Day20HighLow As EnumHigLow20 = EnumHigLow20.enum_tzxqa_f_xx_ta_highlow20d__tzxo_Any
    ''' <summary>
    ''' The property name is spelled HigLow50 and keeps that spelling in the show and hide lists.
    ''' Forms and rules that refer to it must use the same spelling.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute, Display(Name:="50 day High/Low")> Public Property HigLow50 As EnumHigLow50 = EnumHigLow50.enum_tzxqa_f_xx_ta_highlow50d__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), Display(Name:="52 week High/Low"), GeneratesCustomListOnDataFormAttribute()> Public Property HighLow52 As EnumHighLow52 = EnumHighLow52.enum_tzxqa_f_xx_ta_highlow52w__tzxo_Any
    ''' <summary>
    ''' Pattern options resemble several Signal options but use a different prefix and go to a
    ''' different parameter. Pattern's Channel Up adds "ta_pattern_channelup" to f, while Signal's
    ''' Channel Up sends "ta_p_channelup" as s.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Pattern As EnumPattern = EnumPattern.enum_tzxqa_f_xx_ta_pattern__tzxo_Any
    <GeneratesCustomListOnDataFormAttribute(), FinScanCriteriaCategory(EnumCriteriaGroupType.Technical)> Public Property Candles As EnumCandles = EnumCandles.enum_tzxqa_f_xx_ta_candlestick__tzxo_Any
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property Beta As EnumBeta = EnumBeta.enum_tzxqa_f_xx_ta_beta__tzxo_Any
    ''' <summary>
    ''' The Over members come before the Under members. Value 1 sends "ta_averagetruerange_o0.25"
    ''' and is shown as "Over 0.25", because "decimal" is decoded in both the token and the label.
    ''' </summary>
    <FinScanCriteriaCategory(EnumCriteriaGroupType.Technical), GeneratesCustomListOnDataFormAttribute()> Public Property ATR As EnumATR = EnumATR.enum_tzxqa_f_xx_ta_averagetruerange__tzxo_Any

    ''' <summary>
    ''' Members without explicit values run 0, 1, 2, ... in declaration order. The zero member has
    ''' no token after "s_xx_", so GetURL must skip it. Any other member yields the text between
    ''' "s_xx_" and "_tzxo_". For example, Top_Gainers gives "ta_topgainers".
    ''' </summary>
    Public Enum EnumSignal
        ''' <summary>
        ''' This member has value 0 and is the one signal GetURL leaves out. It still appears in the
        ''' drop-down as "None all stocks", because the label lookup splits on "tzxo" and needs no
        ''' token.
        ''' </summary>
        enum_tzxqa_s_xx_tzxo_None_all_stocks
        enum_tzxqa_s_xx_ta_topgainers_tzxo_Top_Gainers
        enum_tzxqa_s_xx_ta_toplosers_tzxo_Top_Losers
        enum_tzxqa_s_xx_ta_newhigh_tzxo_New_High
        enum_tzxqa_s_xx_ta_newlow_tzxo_New_Low
        enum_tzxqa_s_xx_ta_mostvolatile_tzxo_Most_Volatile
        enum_tzxqa_s_xx_ta_mostactive_tzxo_Most_Active
        enum_tzxqa_s_xx_ta_unusualvolume_tzxo_Unusual_Volume
        enum_tzxqa_s_xx_ta_overbought_tzxo_Overbought
        enum_tzxqa_s_xx_ta_oversold_tzxo_Oversold
        ''' <summary>
        ''' Tokens after "s_xx_" keep whatever stem they have, such as "n_downgrades" here and
        ''' "it_latestbuys" below. GetFilName only cuts at the prefix and at "_tzxo_", so it assumes
        ''' no "ta_" group.
        ''' </summary>
        enum_tzxqa_s_xx_n_downgrades_tzxo_Downgrades
        enum_tzxqa_s_xx_n_upgrades_tzxo_Upgrades
        enum_tzxqa_s_xx_n_earningsbefore_tzxo_Earnings_Before
        enum_tzxqa_s_xx_n_earningsafter_tzxo_Earnings_After
        enum_tzxqa_s_xx_it_latestbuys_tzxo_Recent_Insider_Buying
        enum_tzxqa_s_xx_it_latestsales_tzxo_Recent_Insider_Selling
        enum_tzxqa_s_xx_n_majornews_tzxo_Major_News
        ''' <summary>
        ''' The label "Horizontal_S_R" is shown as "Horizontal S R", while the token
        ''' "ta_p_horizontal" is sent unchanged.
        ''' </summary>
        enum_tzxqa_s_xx_ta_p_horizontal_tzxo_Horizontal_S_R
        enum_tzxqa_s_xx_ta_p_tlresistance_tzxo_TL_Resistance
        enum_tzxqa_s_xx_ta_p_tlsupport_tzxo_TL_Support
        enum_tzxqa_s_xx_ta_p_wedgeup_tzxo_Wedge_Up
        enum_tzxqa_s_xx_ta_p_wedgedown_tzxo_Wedge_Down
        ''' <summary>
        ''' Label and token are independent here. This member sends "ta_p_wedgeresistance" but is
        ''' shown as "Triangle Ascending".
        ''' </summary>
        enum_tzxqa_s_xx_ta_p_wedgeresistance_tzxo_Triangle_Ascending
        enum_tzxqa_s_xx_ta_p_wedgesupport_tzxo_Triangle_Descending
        enum_tzxqa_s_xx_ta_p_wedge_tzxo_Wedge
        enum_tzxqa_s_xx_ta_p_channelup_tzxo_Channel_Up
        enum_tzxqa_s_xx_ta_p_channeldown_tzxo_Channel_Down
        enum_tzxqa_s_xx_ta_p_channel_tzxo_Channel
        enum_tzxqa_s_xx_ta_p_doubletop_tzxo_Double_Top
        enum_tzxqa_s_xx_ta_p_doublebottom_tzxo_Double_Bottom
        enum_tzxqa_s_xx_ta_p_multipletop_tzxo_Multiple_Top
        enum_tzxqa_s_xx_ta_p_multiplebottom_tzxo_Multiple_Bottom
        ''' <summary>
        ''' The double underscore in the label gives "Head  Shoulders" with two spaces. The token
        ''' "ta_p_headandshoulders" has none.
        ''' </summary>
        enum_tzxqa_s_xx_ta_p_headandshoulders_tzxo_Head__Shoulders
        ''' <summary>
        ''' This is the last signal member, with value 33. The Signal drop-down therefore holds 34
        ''' entries, keyed "0" through "33".
        ''' </summary>
        enum_tzxqa_s_xx_ta_p_headandshouldersinv_tzxo_Head__Shoulders_Inverse

    End Enum
    ''' <summary>
    ''' Same layout as every criteria enum: "enum_tzxqa_f_xx_" + token + "_tzxo_" + label. The Any
    ''' member must stay first so it keeps value 0. Inserting members shifts every later value,
    ''' because values double as name indexes.
    ''' </summary>
    Public Enum EnumSector
        ''' <summary>
        ''' If this member were ever passed to the token lookup, it would yield "sec": the part
        ''' before "_tzxo_" is "enum_tzxqa_f_xx_sec", and the part after "f_xx_" is "sec". The
        ''' value-0 skip in GetURL keeps that stem out of the address.
        ''' </summary>
        enum_tzxqa_f_xx_sec_tzxo_Any
        enum_tzxqa_f_xx_sec_basicmaterials_tzxo_Basic_Materials
        enum_tzxqa_f_xx_sec_conglomerates_tzxo_Conglomerates
        enum_tzxqa_f_xx_sec_consumergoods_tzxo_Consumer_Goods
        enum_tzxqa_f_xx_sec_financial_tzxo_Financial
        enum_tzxqa_f_xx_sec_healthcare_tzxo_Healthcare
        enum_tzxqa_f_xx_sec_industrialgoods_tzxo_Industrial_Goods
        enum_tzxqa_f_xx_sec_services_tzxo_Services
        ''' <summary>
        ''' Value 8 gives the name "enum_tzxqa_f_xx_sec_technology_tzxo_Technology", which becomes
        ''' the token "sec_technology" and the label "Technology".
        ''' </summary>
        enum_tzxqa_f_xx_sec_technology_tzxo_Technology
        enum_tzxqa_f_xx_sec_utilities_tzxo_Utilities
    End Enum
    ''' <summary>
    ''' The Any member has an empty token, "f_xx_" directly followed by "_tzxo_". It would produce
    ''' an empty filter if value 0 were not skipped.
    ''' </summary>
    Public Enum EnumExchange
        enum_tzxqa_f_xx__tzxo_Any
        enum_tzxqa_f_xx_exch_amex_tzxo_AMEX
        enum_tzxqa_f_xx_exch_nasd_tzxo_NASDAQ
        enum_tzxqa_f_xx_exch_nyse_tzxo_NYSE
    End Enum
    ''' <summary>
    ''' Double underscores in a label become two spaces. No collapsing happens:
    ''' "Accident__and__Health_Insurance" is shown as "Accident  and  Health Insurance".
    ''' </summary>
    Public Enum EnumIndustry
        enum_tzxqa_f_xx_ind__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "ind_stocksonly" and is shown as "Stocks only ex Funds".
        ''' </summary>
        enum_tzxqa_f_xx_ind_stocksonly_tzxo_Stocks_only_ex_Funds
        enum_tzxqa_f_xx_ind_exchangetradedfund_tzxo_Exchange_Traded_Fund
        enum_tzxqa_f_xx_ind_accidenthealthinsurance_tzxo_Accident__and__Health_Insurance
        enum_tzxqa_f_xx_ind_advertisingagencies_tzxo_Advertising_Agencies
        ''' <summary>
        ''' The three underscores before "Major" give "Aerospace Defense   Major Diversified" with
        ''' three spaces. The token "ind_aerospacedefensemajordiversified" is unaffected.
        ''' </summary>
        enum_tzxqa_f_xx_ind_aerospacedefensemajordiversified_tzxo_Aerospace_Defense___Major_Diversified
        enum_tzxqa_f_xx_ind_aerospacedefenseproductsservices_tzxo_Aerospace_Defense_Products__and__Services
        enum_tzxqa_f_xx_ind_agriculturalchemicals_tzxo_Agricultural_Chemicals
        enum_tzxqa_f_xx_ind_airdeliveryfreightservices_tzxo_Air_Delivery__and__Freight_Services
        enum_tzxqa_f_xx_ind_airservicesother_tzxo_Air_Services_Other
        enum_tzxqa_f_xx_ind_aluminum_tzxo_Aluminum
        enum_tzxqa_f_xx_ind_apparelstores_tzxo_Apparel_Stores
        enum_tzxqa_f_xx_ind_appliances_tzxo_Appliances
        enum_tzxqa_f_xx_ind_applicationsoftware_tzxo_Application_Software
        enum_tzxqa_f_xx_ind_assetmanagement_tzxo_Asset_Management
        enum_tzxqa_f_xx_ind_autodealerships_tzxo_Auto_Dealerships
        enum_tzxqa_f_xx_ind_automanufacturersmajor_tzxo_Auto_Manufacturers___Major
        enum_tzxqa_f_xx_ind_autoparts_tzxo_Auto_Parts
        enum_tzxqa_f_xx_ind_autopartsstores_tzxo_Auto_Parts_Stores
        enum_tzxqa_f_xx_ind_autopartswholesale_tzxo_Auto_Parts_Wholesale
        enum_tzxqa_f_xx_ind_basicmaterialswholesale_tzxo_Basic_Materials_Wholesale
        enum_tzxqa_f_xx_ind_beveragesbrewers_tzxo_Beverages_Brewers
        enum_tzxqa_f_xx_ind_beveragessoftdrinks_tzxo_Beverages__Soft_Drinks
        enum_tzxqa_f_xx_ind_beverageswineriesdistillers_tzxo_Beverages__Wineries__and__Distillers
        enum_tzxqa_f_xx_ind_biotechnology_tzxo_Biotechnology
        enum_tzxqa_f_xx_ind_broadcastingradio_tzxo_Broadcasting__Radio
        enum_tzxqa_f_xx_ind_broadcastingtv_tzxo_Broadcasting__TV
        enum_tzxqa_f_xx_ind_buildingmaterialswholesale_tzxo_Building_Materials_Wholesale
        enum_tzxqa_f_xx_ind_businessequipment_tzxo_Business_Equipment
        enum_tzxqa_f_xx_ind_businessservices_tzxo_Business_Services
        enum_tzxqa_f_xx_ind_businesssoftwareservices_tzxo_Business_Software__and__Services
        enum_tzxqa_f_xx_ind_catalogmailorderhouses_tzxo_Catalog__and__Mail_Order_Houses
        enum_tzxqa_f_xx_ind_catvsystems_tzxo_CATV_Systems
        enum_tzxqa_f_xx_ind_cement_tzxo_Cement
        enum_tzxqa_f_xx_ind_chemicalsmajordiversified_tzxo_Chemicals__Major_Diversified
        ''' <summary>
        ''' EnumIndustry holds 36 members, values 0 to 35. Cigarettes is value 35 and sends
        ''' "ind_cigarettes".
        ''' </summary>
        enum_tzxqa_f_xx_ind_cigarettes_tzxo_Cigarettes
    End Enum

    ''' <summary>
    ''' Labels are shown exactly as written after underscores become spaces. "Mega_200bln_and_more"
    ''' is shown as "Mega 200bln and more", and the sent token is "cap_mega".
    ''' </summary>
    Public Enum EnumMarketCap
        enum_tzxqa_f_xx_cap__tzxo_Any
        enum_tzxqa_f_xx_cap_mega_tzxo_Mega_200bln_and_more
        enum_tzxqa_f_xx_cap_large_tzxo_Large_10bln_to_200bln
        enum_tzxqa_f_xx_cap_mid_tzxo_Mid_2bln_to_10bln
        enum_tzxqa_f_xx_cap_small_tzxo_Small_300mln_to_2bln
        enum_tzxqa_f_xx_cap_micro_tzxo_Micro_50mln_to_300mln
        enum_tzxqa_f_xx_cap_nano_tzxo_Nano_under_50mln
        enum_tzxqa_f_xx_cap_largeover_tzxo_Large_over_10bln
        enum_tzxqa_f_xx_cap_midover_tzxo_Mid_over_2bln
        enum_tzxqa_f_xx_cap_smallover_tzxo_Small_over_300mln
        enum_tzxqa_f_xx_cap_microover_tzxo_Micro_over_50mln
        enum_tzxqa_f_xx_cap_largeunder_tzxo_Large_under_200bln
        enum_tzxqa_f_xx_cap_midunder_tzxo_Mid_under_10bln
        enum_tzxqa_f_xx_cap_smallunder_tzxo_Small_under_2bln
        ''' <summary>
        ''' Value 14 sends "cap_microunder" and is shown as "Micro under 300mln". "mln" and "bln"
        ''' are not among the replaced codes, so they stay as written.
        ''' </summary>
        enum_tzxqa_f_xx_cap_microunder_tzxo_Micro_under_300mln
    End Enum
    ''' <summary>
    ''' "Greater_Than" is turned into "&gt;" and "pct" into "%". "High_Greater_Than_5pct" is shown
    ''' as "High &gt; 5%", and the token sent is "fa_div_high".
    ''' </summary>
    Public Enum EnumDividendYield
        enum_tzxqa_f_xx_fa_div__tzxo_Any
        ''' <summary>
        ''' Value 1 is shown as "None 0%" but still sends "fa_div_none", because only value 0 is
        ''' skipped. A label starting with None does not mean that nothing is sent.
        ''' </summary>
        enum_tzxqa_f_xx_fa_div_none_tzxo_None_0pct
        ''' <summary>
        ''' The label becomes "Positive &gt; 0%". Underscores turn into spaces first, which gives
        ''' "Greater Than", and that text is then replaced by "&gt;".
        ''' </summary>
        enum_tzxqa_f_xx_fa_div_pos_tzxo_Positive_Greater_Than_0pct
        enum_tzxqa_f_xx_fa_div_high_tzxo_High_Greater_Than_5pct
        enum_tzxqa_f_xx_fa_div_veryhigh_tzxo_Very_High_Greater_Than_10pct
        enum_tzxqa_f_xx_fa_div_o1_tzxo_Over_1pct
        enum_tzxqa_f_xx_fa_div_o2_tzxo_Over_2pct
        enum_tzxqa_f_xx_fa_div_o3_tzxo_Over_3pct
        enum_tzxqa_f_xx_fa_div_o4_tzxo_Over_4pct
        enum_tzxqa_f_xx_fa_div_o5_tzxo_Over_5pct
        enum_tzxqa_f_xx_fa_div_o6_tzxo_Over_6pct
        enum_tzxqa_f_xx_fa_div_o7_tzxo_Over_7pct
        enum_tzxqa_f_xx_fa_div_o8_tzxo_Over_8pct
        enum_tzxqa_f_xx_fa_div_o9_tzxo_Over_9pct
        enum_tzxqa_f_xx_fa_div_o10_tzxo_Over_10pct

    End Enum
    ''' <summary>
    ''' A trailing underscore in a label is removed by Trim, so "Low_" is shown as "Low".
    ''' </summary>
    Public Enum EnumFloatShort
        enum_tzxqa_f_xx_sh_short__tzxo_Any
        enum_tzxqa_f_xx_sh_short_low_tzxo_Low_
        ''' <summary>
        ''' This member is shown as "High &gt; 20%" and sends "sh_short_high".
        ''' </summary>
        enum_tzxqa_f_xx_sh_short_high_tzxo_High_Greater_Than_20pct
        enum_tzxqa_f_xx_sh_short_u5_tzxo_Under_5pct
        enum_tzxqa_f_xx_sh_short_u10_tzxo_Under_10pct
        enum_tzxqa_f_xx_sh_short_u15_tzxo_Under_15pct
        enum_tzxqa_f_xx_sh_short_u20_tzxo_Under_20pct
        enum_tzxqa_f_xx_sh_short_u25_tzxo_Under_25pct
        enum_tzxqa_f_xx_sh_short_u30_tzxo_Under_30pct
        enum_tzxqa_f_xx_sh_short_o5_tzxo_Over_5pct
        enum_tzxqa_f_xx_sh_short_o10_tzxo_Over_10pct
        enum_tzxqa_f_xx_sh_short_o15_tzxo_Over_15pct
        enum_tzxqa_f_xx_sh_short_o20_tzxo_Over_20pct
        enum_tzxqa_f_xx_sh_short_o25_tzxo_Over_25pct
        enum_tzxqa_f_xx_sh_short_o30_tzxo_Over_30pct

    End Enum
    ''' <summary>
    ''' Any is value 0 and sends nothing. The other three members take values 1 to 3. For example,
    ''' Shortable, value 2, sends "sh_opt_short" and is shown as "Shortable".
    ''' </summary>
    Public Enum EnumOptionsShort
        enum_tzxqa_f_xx_sh_opt__tzxo_Any
        enum_tzxqa_f_xx_sh_opt_option_tzxo_Optionable
        enum_tzxqa_f_xx_sh_opt_short_tzxo_Shortable
        enum_tzxqa_f_xx_sh_opt_optionshort_tzxo_Optionable_and_shortable
    End Enum
    ''' <summary>
    ''' "minus" and "plus" in labels become "-" and "+". "Today_minus15pct" is shown as "Today
    ''' -15%", while the token "ta_perf_d15u" is sent unchanged.
    ''' </summary>
    Public Enum EnumPerformance
        ''' <summary>
        ''' This Any member would give the stem "ta_perf" if passed to the token lookup. GetURL
        ''' skips value 0, so it is never sent.
        ''' </summary>
        enum_tzxqa_f_xx_ta_perf__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "ta_perf_dup" and is shown as "Today Up". Tokens use "u" and "o" suffixes,
        ''' while labels use words, and the two are not derived from each other.
        ''' </summary>
        enum_tzxqa_f_xx_ta_perf_dup_tzxo_Today_Up
        enum_tzxqa_f_xx_ta_perf_ddown_tzxo_Today_Down
        enum_tzxqa_f_xx_ta_perf_d15u_tzxo_Today_minus15pct
        enum_tzxqa_f_xx_ta_perf_d10u_tzxo_Today_minus10pct
        enum_tzxqa_f_xx_ta_perf_d5u_tzxo_Today_minus5pct
        ''' <summary>
        ''' The label becomes "Today +5%" through the "plus" and "pct" swaps. The token
        ''' "ta_perf_d5o" is sent as written.
        ''' </summary>
        enum_tzxqa_f_xx_ta_perf_d5o_tzxo_Today_plus5pct
        enum_tzxqa_f_xx_ta_perf_d10o_tzxo_Today_plus10pct
        enum_tzxqa_f_xx_ta_perf_d15o_tzxo_Today_plus15pct
        enum_tzxqa_f_xx_ta_perf_1w30u_tzxo_Week_minus30pct
        enum_tzxqa_f_xx_ta_perf_1w20u_tzxo_Week_minus20pct
        enum_tzxqa_f_xx_ta_perf_1w10u_tzxo_Week_minus10pct
        enum_tzxqa_f_xx_ta_perf_1wdown_tzxo_Week_Down
        enum_tzxqa_f_xx_ta_perf_1wup_tzxo_Week_Up
        enum_tzxqa_f_xx_ta_perf_1w10o_tzxo_Week_plus10pct
        enum_tzxqa_f_xx_ta_perf_1w20o_tzxo_Week_plus20pct
        enum_tzxqa_f_xx_ta_perf_1w30o_tzxo_Week_plus30pct
        enum_tzxqa_f_xx_ta_perf_4w50u_tzxo_Month_minus50pct
        enum_tzxqa_f_xx_ta_perf_4w30u_tzxo_Month_minus30pct
        enum_tzxqa_f_xx_ta_perf_4w20u_tzxo_Month_minus20pct
        enum_tzxqa_f_xx_ta_perf_4w10u_tzxo_Month_minus10pct
        enum_tzxqa_f_xx_ta_perf_4wdown_tzxo_Month_Down
        enum_tzxqa_f_xx_ta_perf_4wup_tzxo_Month_Up
        enum_tzxqa_f_xx_ta_perf_4w10o_tzxo_Month_plus10pct
        enum_tzxqa_f_xx_ta_perf_4w20o_tzxo_Month_plus20pct
        enum_tzxqa_f_xx_ta_perf_4w30o_tzxo_Month_plus30pct
        enum_tzxqa_f_xx_ta_perf_4w50o_tzxo_Month_plus50pct
        enum_tzxqa_f_xx_ta_perf_13w50u_tzxo_Quarter_minus50pct
        enum_tzxqa_f_xx_ta_perf_13w30u_tzxo_Quarter_minus30pct
        enum_tzxqa_f_xx_ta_perf_13w20u_tzxo_Quarter_minus20pct
        enum_tzxqa_f_xx_ta_perf_13w10u_tzxo_Quarter_minus10pct
        enum_tzxqa_f_xx_ta_perf_13wdown_tzxo_Quarter_Down
        enum_tzxqa_f_xx_ta_perf_13wup_tzxo_Quarter_Up
        enum_tzxqa_f_xx_ta_perf_13w10o_tzxo_Quarter_plus10pct
        enum_tzxqa_f_xx_ta_perf_13w20o_tzxo_Quarter_plus20pct
        enum_tzxqa_f_xx_ta_perf_13w30o_tzxo_Quarter_plus30pct

    End Enum
    ''' <summary>
    ''' EnumVolatility follows the same layout as the other criteria enums. The blank line inside
    ''' the enum has no effect on the values, which still run 0 to 21.
    ''' </summary>
    Public Enum EnumVolatility

        enum_tzxqa_f_xx_ta_volatility__tzxo_Any
        enum_tzxqa_f_xx_ta_volatility_wo3_tzxo_Week___Over_3pct
        enum_tzxqa_f_xx_ta_volatility_wo4_tzxo_Week___Over_4pct
        enum_tzxqa_f_xx_ta_volatility_wo5_tzxo_Week___Over_5pct
        enum_tzxqa_f_xx_ta_volatility_wo6_tzxo_Week___Over_6pct
        enum_tzxqa_f_xx_ta_volatility_wo7_tzxo_Week___Over_7pct
        enum_tzxqa_f_xx_ta_volatility_wo8_tzxo_Week___Over_8pct
        enum_tzxqa_f_xx_ta_volatility_wo9_tzxo_Week___Over_9pct
        enum_tzxqa_f_xx_ta_volatility_wo10_tzxo_Week___Over_10pct
        enum_tzxqa_f_xx_ta_volatility_wo12_tzxo_Week___Over_12pct
        enum_tzxqa_f_xx_ta_volatility_wo15_tzxo_Week___Over_15pct
        ''' <summary>
        ''' Value 11 sends "ta_volatility_mo2" and is shown as "Month   Over 2%". Like the week
        ''' options, it has three spaces, from the triple underscore.
        ''' </summary>
        enum_tzxqa_f_xx_ta_volatility_mo2_tzxo_Month___Over_2pct
        enum_tzxqa_f_xx_ta_volatility_mo3_tzxo_Month___Over_3pct
        enum_tzxqa_f_xx_ta_volatility_mo4_tzxo_Month___Over_4pct
        enum_tzxqa_f_xx_ta_volatility_mo5_tzxo_Month___Over_5pct
        enum_tzxqa_f_xx_ta_volatility_mo6_tzxo_Month___Over_6pct
        enum_tzxqa_f_xx_ta_volatility_mo7_tzxo_Month___Over_7pct
        enum_tzxqa_f_xx_ta_volatility_mo8_tzxo_Month___Over_8pct
        enum_tzxqa_f_xx_ta_volatility_mo9_tzxo_Month___Over_9pct
        enum_tzxqa_f_xx_ta_volatility_mo10_tzxo_Month___Over_10pct
        enum_tzxqa_f_xx_ta_volatility_mo12_tzxo_Month___Over_12pct
        enum_tzxqa_f_xx_ta_volatility_mo15_tzxo_Month___Over_15pct

    End Enum
    ''' <summary>
    ''' Two members, nob60 and nob50, both show as "Not Overbought". The list key, not the label,
    ''' tells them apart.
    ''' </summary>
    Public Enum EnumRsi
        enum_tzxqa_f_xx_ta_rsi__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "ta_rsi_ob90" and is shown as "Overbought 90".
        ''' </summary>
        enum_tzxqa_f_xx_ta_rsi_ob90_tzxo_Overbought_90
        enum_tzxqa_f_xx_ta_rsi_ob80_tzxo_Overbought_80
        enum_tzxqa_f_xx_ta_rsi_ob70_tzxo_Overbought_70
        enum_tzxqa_f_xx_ta_rsi_ob60_tzxo_Overbought_60
        enum_tzxqa_f_xx_ta_rsi_os40_tzxo_Oversold_40
        enum_tzxqa_f_xx_ta_rsi_os30_tzxo_Oversold_30
        enum_tzxqa_f_xx_ta_rsi_os20_tzxo_Oversold_20
        enum_tzxqa_f_xx_ta_rsi_os10_tzxo_Oversold_10
        enum_tzxqa_f_xx_ta_rsi_nob60_tzxo_Not_Overbought_
        enum_tzxqa_f_xx_ta_rsi_nob50_tzxo_Not_Overbought_
        ''' <summary>
        ''' The label becomes "Not Oversold &gt;50": underscores turn into spaces, the text is
        ''' trimmed, and "Greater Than" is replaced with "&gt;" directly before the 50.
        ''' </summary>
        enum_tzxqa_f_xx_ta_rsi_nos50_tzxo_Not_Oversold_Greater_Than50
        enum_tzxqa_f_xx_ta_rsi_nos40_tzxo_Not_Oversold_Greater_Than40

    End Enum
    ''' <summary>
    ''' "Up" (value 1, "ta_gap_u") and "Up 0%" (value 2, "ta_gap_u0") are separate options with
    ''' separate tokens. The same holds for the Down pair later in the list.
    ''' </summary>
    Public Enum EnumGap
        enum_tzxqa_f_xx_ta_gap__tzxo_Any
        enum_tzxqa_f_xx_ta_gap_u_tzxo_Up
        enum_tzxqa_f_xx_ta_gap_u0_tzxo_Up_0pct
        enum_tzxqa_f_xx_ta_gap_u1_tzxo_Up_1pct
        enum_tzxqa_f_xx_ta_gap_u2_tzxo_Up_2pct
        enum_tzxqa_f_xx_ta_gap_u3_tzxo_Up_3pct
        enum_tzxqa_f_xx_ta_gap_u4_tzxo_Up_4pct
        enum_tzxqa_f_xx_ta_gap_u5_tzxo_Up_5pct
        enum_tzxqa_f_xx_ta_gap_u6_tzxo_Up_6pct
        enum_tzxqa_f_xx_ta_gap_u7_tzxo_Up_7pct
        enum_tzxqa_f_xx_ta_gap_u8_tzxo_Up_8pct
        enum_tzxqa_f_xx_ta_gap_u9_tzxo_Up_9pct
        enum_tzxqa_f_xx_ta_gap_u10_tzxo_Up_10pct
        enum_tzxqa_f_xx_ta_gap_u15_tzxo_Up_15pct
        enum_tzxqa_f_xx_ta_gap_u20_tzxo_Up_20pct
        enum_tzxqa_f_xx_ta_gap_d_tzxo_Down
        enum_tzxqa_f_xx_ta_gap_d0_tzxo_Down_0pct
        enum_tzxqa_f_xx_ta_gap_d1_tzxo_Down_1pct
        enum_tzxqa_f_xx_ta_gap_d2_tzxo_Down_2pct
        enum_tzxqa_f_xx_ta_gap_d3_tzxo_Down_3pct
        enum_tzxqa_f_xx_ta_gap_d4_tzxo_Down_4pct
        enum_tzxqa_f_xx_ta_gap_d5_tzxo_Down_5pct
        enum_tzxqa_f_xx_ta_gap_d6_tzxo_Down_6pct
        enum_tzxqa_f_xx_ta_gap_d7_tzxo_Down_7pct
        enum_tzxqa_f_xx_ta_gap_d8_tzxo_Down_8pct
        enum_tzxqa_f_xx_ta_gap_d9_tzxo_Down_9pct
        enum_tzxqa_f_xx_ta_gap_d10_tzxo_Down_10pct
        enum_tzxqa_f_xx_ta_gap_d15_tzxo_Down_15pct
        enum_tzxqa_f_xx_ta_gap_d20_tzxo_Down_20pct

    End Enum
    ''' <summary>
    ''' Value 1 sends "ta_sma20_pb" and is shown as "Price below SMA20". The numbered variants
    ''' append the percentage, for example "ta_sma20_pb10" for "Price 10% below SMA20".
    ''' </summary>
    Public Enum EnumSMA20
        enum_tzxqa_f_xx_ta_sma20__tzxo_Any
        enum_tzxqa_f_xx_ta_sma20_pb_tzxo_Price_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pb10_tzxo_Price_10pct_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pb20_tzxo_Price_20pct_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pb30_tzxo_Price_30pct_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pb40_tzxo_Price_40pct_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pb50_tzxo_Price_50pct_below_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa_tzxo_Price_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa10_tzxo_Price_10pct_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa20_tzxo_Price_20pct_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa30_tzxo_Price_30pct_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa40_tzxo_Price_40pct_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pa50_tzxo_Price_50pct_above_SMA20
        enum_tzxqa_f_xx_ta_sma20_pc_tzxo_Price_crossed_SMA20
        enum_tzxqa_f_xx_ta_sma20_pca_tzxo_Price_crossed_SMA20_above
        enum_tzxqa_f_xx_ta_sma20_pcb_tzxo_Price_crossed_SMA20_below
        ''' <summary>
        ''' Value 16 sends "ta_sma20_cross50" and is shown as "SMA20 crossed SMA50". The "a" and "b"
        ''' suffixes on the next two members add "above" and "below".
        ''' </summary>
        enum_tzxqa_f_xx_ta_sma20_cross50_tzxo_SMA20_crossed_SMA50
        enum_tzxqa_f_xx_ta_sma20_cross50a_tzxo_SMA20_crossed_SMA50_above
        enum_tzxqa_f_xx_ta_sma20_cross50b_tzxo_SMA20_crossed_SMA50_below
        enum_tzxqa_f_xx_ta_sma20_cross200_tzxo_SMA20_crossed_SMA200
        enum_tzxqa_f_xx_ta_sma20_cross200a_tzxo_SMA20_crossed_SMA200_above
        enum_tzxqa_f_xx_ta_sma20_cross200b_tzxo_SMA20_crossed_SMA200_below
        enum_tzxqa_f_xx_ta_sma20_sa50_tzxo_SMA20_above_SMA50
        enum_tzxqa_f_xx_ta_sma20_sb50_tzxo_SMA20_below_SMA50
        enum_tzxqa_f_xx_ta_sma20_sa200_tzxo_SMA20_above_SMA200
        enum_tzxqa_f_xx_ta_sma20_sb200_tzxo_SMA20_below_SMA200

    End Enum
    Public Enum EnumSMA50
        enum_tzxqa_f_xx_ta_sma50__tzxo_Any
        enum_tzxqa_f_xx_ta_sma50_pb_tzxo_Price_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pb10_tzxo_Price_10pct_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pb20_tzxo_Price_20pct_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pb30_tzxo_Price_30pct_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pb40_tzxo_Price_40pct_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pb50_tzxo_Price_50pct_below_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa_tzxo_Price_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa10_tzxo_Price_10pct_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa20_tzxo_Price_20pct_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa30_tzxo_Price_30pct_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa40_tzxo_Price_40pct_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pa50_tzxo_Price_50pct_above_SMA50
        enum_tzxqa_f_xx_ta_sma50_pc_tzxo_Price_crossed_SMA50
        enum_tzxqa_f_xx_ta_sma50_pca_tzxo_Price_crossed_SMA50_above
        enum_tzxqa_f_xx_ta_sma50_pcb_tzxo_Price_crossed_SMA50_below
        enum_tzxqa_f_xx_ta_sma50_cross20_tzxo_SMA50_crossed_SMA20
        enum_tzxqa_f_xx_ta_sma50_cross20a_tzxo_SMA50_crossed_SMA20_above
        enum_tzxqa_f_xx_ta_sma50_cross20b_tzxo_SMA50_crossed_SMA20_below
        enum_tzxqa_f_xx_ta_sma50_cross200_tzxo_SMA50_crossed_SMA200
        enum_tzxqa_f_xx_ta_sma50_cross200a_tzxo_SMA50_crossed_SMA200_above
        enum_tzxqa_f_xx_ta_sma50_cross200b_tzxo_SMA50_crossed_SMA200_below
        enum_tzxqa_f_xx_ta_sma50_sa20_tzxo_SMA50_above_SMA20
        enum_tzxqa_f_xx_ta_sma50_sb20_tzxo_SMA50_below_SMA20
        enum_tzxqa_f_xx_ta_sma50_sa200_tzxo_SMA50_above_SMA200
        enum_tzxqa_f_xx_ta_sma50_sb200_tzxo_SMA50_below_SMA200
    End Enum
    ''' <summary>
    ''' EnumSMA200 has more percentage steps than EnumSMA20 and EnumSMA50, up to 90 below and 100
    ''' above. Equal labels therefore carry different values across the three enums, and a key from
    ''' one drop-down cannot be used for another.
    ''' </summary>
    Public Enum EnumSMA200
        enum_tzxqa_f_xx_ta_sma200__tzxo_Any
        enum_tzxqa_f_xx_ta_sma200_pb_tzxo_Price_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb10_tzxo_Price_10pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb20_tzxo_Price_20pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb30_tzxo_Price_30pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb40_tzxo_Price_40pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb50_tzxo_Price_50pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb60_tzxo_Price_60pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb70_tzxo_Price_70pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb80_tzxo_Price_80pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pb90_tzxo_Price_90pct_below_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa_tzxo_Price_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa10_tzxo_Price_10pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa20_tzxo_Price_20pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa30_tzxo_Price_30pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa40_tzxo_Price_40pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa50_tzxo_Price_50pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa60_tzxo_Price_60pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa70_tzxo_Price_70pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa80_tzxo_Price_80pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa90_tzxo_Price_90pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pa100_tzxo_Price_100pct_above_SMA200
        enum_tzxqa_f_xx_ta_sma200_pc_tzxo_Price_crossed_SMA200
        enum_tzxqa_f_xx_ta_sma200_pca_tzxo_Price_crossed_SMA200_above
        enum_tzxqa_f_xx_ta_sma200_pcb_tzxo_Price_crossed_SMA200_below
        enum_tzxqa_f_xx_ta_sma200_cross20_tzxo_SMA200_crossed_SMA20
        enum_tzxqa_f_xx_ta_sma200_cross20a_tzxo_SMA200_crossed_SMA20_above
        enum_tzxqa_f_xx_ta_sma200_cross20b_tzxo_SMA200_crossed_SMA20_below
        enum_tzxqa_f_xx_ta_sma200_cross50_tzxo_SMA200_crossed_SMA50
        enum_tzxqa_f_xx_ta_sma200_cross50a_tzxo_SMA200_crossed_SMA50_above
        enum_tzxqa_f_xx_ta_sma200_cross50b_tzxo_SMA200_crossed_SMA50_below
        enum_tzxqa_f_xx_ta_sma200_sa20_tzxo_SMA200_above_SMA20
        enum_tzxqa_f_xx_ta_sma200_sb20_tzxo_SMA200_below_SMA20
        enum_tzxqa_f_xx_ta_sma200_sa50_tzxo_SMA200_above_SMA50
        enum_tzxqa_f_xx_ta_sma200_sb50_tzxo_SMA200_below_SMA50

    End Enum
    ''' <summary>
    ''' Value 1 sends "ta_change_u" and is shown as "Up". Value 14 sends "ta_change_d" and is shown
    ''' as "Down".
    ''' </summary>
    Public Enum EnumChange
        enum_tzxqa_f_xx_ta_change__tzxo_Any
        enum_tzxqa_f_xx_ta_change_u_tzxo_Up
        enum_tzxqa_f_xx_ta_change_u1_tzxo_Up_1pct
        enum_tzxqa_f_xx_ta_change_u2_tzxo_Up_2pct
        enum_tzxqa_f_xx_ta_change_u3_tzxo_Up_3pct
        enum_tzxqa_f_xx_ta_change_u4_tzxo_Up_4pct
        enum_tzxqa_f_xx_ta_change_u5_tzxo_Up_5pct
        enum_tzxqa_f_xx_ta_change_u6_tzxo_Up_6pct
        enum_tzxqa_f_xx_ta_change_u7_tzxo_Up_7pct
        enum_tzxqa_f_xx_ta_change_u8_tzxo_Up_8pct
        enum_tzxqa_f_xx_ta_change_u9_tzxo_Up_9pct
        enum_tzxqa_f_xx_ta_change_u10_tzxo_Up_10pct
        enum_tzxqa_f_xx_ta_change_u15_tzxo_Up_15pct
        enum_tzxqa_f_xx_ta_change_u20_tzxo_Up_20pct
        enum_tzxqa_f_xx_ta_change_d_tzxo_Down
        enum_tzxqa_f_xx_ta_change_d1_tzxo_Down_1pct
        enum_tzxqa_f_xx_ta_change_d2_tzxo_Down_2pct
        enum_tzxqa_f_xx_ta_change_d3_tzxo_Down_3pct
        enum_tzxqa_f_xx_ta_change_d4_tzxo_Down_4pct
        enum_tzxqa_f_xx_ta_change_d5_tzxo_Down_5pct
        enum_tzxqa_f_xx_ta_change_d6_tzxo_Down_6pct
        enum_tzxqa_f_xx_ta_change_d7_tzxo_Down_7pct
        enum_tzxqa_f_xx_ta_change_d8_tzxo_Down_8pct
        enum_tzxqa_f_xx_ta_change_d9_tzxo_Down_9pct
        enum_tzxqa_f_xx_ta_change_d10_tzxo_Down_10pct
        enum_tzxqa_f_xx_ta_change_d15_tzxo_Down_15pct
        enum_tzxqa_f_xx_ta_change_d20_tzxo_Down_20pct

    End Enum
    Public Enum EnumChangeOpen
        enum_tzxqa_f_xx_ta_changeopen__tzxo_Any
        enum_tzxqa_f_xx_ta_changeopen_u_tzxo_Up
        enum_tzxqa_f_xx_ta_changeopen_u1_tzxo_Up_1pct
        enum_tzxqa_f_xx_ta_changeopen_u2_tzxo_Up_2pct
        enum_tzxqa_f_xx_ta_changeopen_u3_tzxo_Up_3pct
        enum_tzxqa_f_xx_ta_changeopen_u4_tzxo_Up_4pct
        enum_tzxqa_f_xx_ta_changeopen_u5_tzxo_Up_5pct
        enum_tzxqa_f_xx_ta_changeopen_u6_tzxo_Up_6pct
        enum_tzxqa_f_xx_ta_changeopen_u7_tzxo_Up_7pct
        enum_tzxqa_f_xx_ta_changeopen_u8_tzxo_Up_8pct
        enum_tzxqa_f_xx_ta_changeopen_u9_tzxo_Up_9pct
        enum_tzxqa_f_xx_ta_changeopen_u10_tzxo_Up_10pct
        enum_tzxqa_f_xx_ta_changeopen_u15_tzxo_Up_15pct
        enum_tzxqa_f_xx_ta_changeopen_u20_tzxo_Up_20pct
        enum_tzxqa_f_xx_ta_changeopen_d_tzxo_Down
        enum_tzxqa_f_xx_ta_changeopen_d1_tzxo_Down_1pct
        enum_tzxqa_f_xx_ta_changeopen_d2_tzxo_Down_2pct
        enum_tzxqa_f_xx_ta_changeopen_d3_tzxo_Down_3pct
        enum_tzxqa_f_xx_ta_changeopen_d4_tzxo_Down_4pct
        enum_tzxqa_f_xx_ta_changeopen_d5_tzxo_Down_5pct
        enum_tzxqa_f_xx_ta_changeopen_d6_tzxo_Down_6pct
        enum_tzxqa_f_xx_ta_changeopen_d7_tzxo_Down_7pct
        enum_tzxqa_f_xx_ta_changeopen_d8_tzxo_Down_8pct
        enum_tzxqa_f_xx_ta_changeopen_d9_tzxo_Down_9pct
        enum_tzxqa_f_xx_ta_changeopen_d10_tzxo_Down_10pct
        enum_tzxqa_f_xx_ta_changeopen_d15_tzxo_Down_15pct
        enum_tzxqa_f_xx_ta_changeopen_d20_tzxo_Down_20pct

    End Enum
    ''' <summary>
    ''' Range labels rely on the "minus" replacement: "0minus3pct_below_High" is shown as "0-3%
    ''' below High", with token "ta_highlow20d_b0to3h".
    ''' </summary>
    Public Enum EnumHigLow20
        ''' <summary>
        ''' Value 1, New High, sends "ta_highlow20d_nh". EnumHigLow50 and EnumHighLow52 follow the
        ''' same pattern with their own stems.
        ''' </summary>
        enum_tzxqa_f_xx_ta_highlow20d__tzxo_Any
        enum_tzxqa_f_xx_ta_highlow20d_nh_tzxo_New_High
        enum_tzxqa_f_xx_ta_highlow20d_nl_tzxo_New_Low
        enum_tzxqa_f_xx_ta_highlow20d_b5h_tzxo_5pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b10h_tzxo_10pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b15h_tzxo_15pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b20h_tzxo_20pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b30h_tzxo_30pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b40h_tzxo_40pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b50h_tzxo_50pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b0to3h_tzxo_0minus3pct_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b0to5h_tzxo_0minus5pct_below_High
        enum_tzxqa_f_xx_ta_highlow20d_b0to10h_tzxo_0minus10pct_below_High
        ''' <summary>
        ''' This member sends "ta_highlow20d_a5h" and is shown as "5% or more above Low". The token
        ''' keeps its "h" ending even though the label refers to Low.
        ''' </summary>
        enum_tzxqa_f_xx_ta_highlow20d_a5h_tzxo_5pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a10h_tzxo_10pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a15h_tzxo_15pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a20h_tzxo_20pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a30h_tzxo_30pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a40h_tzxo_40pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a50h_tzxo_50pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a0to3h_tzxo_0minus3pct_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a0to5h_tzxo_0minus5pct_above_Low
        enum_tzxqa_f_xx_ta_highlow20d_a0to10h_tzxo_0minus10pct_above_Low

    End Enum
    Public Enum EnumHigLow50
        enum_tzxqa_f_xx_ta_highlow50d__tzxo_Any
        enum_tzxqa_f_xx_ta_highlow50d_nh_tzxo_New_High
        enum_tzxqa_f_xx_ta_highlow50d_nl_tzxo_New_Low
        enum_tzxqa_f_xx_ta_highlow50d_b5h_tzxo_5pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b10h_tzxo_10pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b15h_tzxo_15pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b20h_tzxo_20pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b30h_tzxo_30pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b40h_tzxo_40pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b50h_tzxo_50pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b0to3h_tzxo_0minus3pct_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b0to5h_tzxo_0minus5pct_below_High
        enum_tzxqa_f_xx_ta_highlow50d_b0to10h_tzxo_0minus10pct_below_High
        enum_tzxqa_f_xx_ta_highlow50d_a5h_tzxo_5pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a10h_tzxo_10pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a15h_tzxo_15pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a20h_tzxo_20pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a30h_tzxo_30pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a40h_tzxo_40pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a50h_tzxo_50pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a0to3h_tzxo_0minus3pct_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a0to5h_tzxo_0minus5pct_above_Low
        enum_tzxqa_f_xx_ta_highlow50d_a0to10h_tzxo_0minus10pct_above_Low

    End Enum
    ''' <summary>
    ''' EnumHighLow52 holds 36 members, values 0 to 35. It has more steps than the 20-day and 50-day
    ''' lists, so equal labels do not share values across these enums.
    ''' </summary>
    Public Enum EnumHighLow52
        enum_tzxqa_f_xx_ta_highlow52w__tzxo_Any
        enum_tzxqa_f_xx_ta_highlow52w_nh_tzxo_New_High
        enum_tzxqa_f_xx_ta_highlow52w_nl_tzxo_New_Low
        enum_tzxqa_f_xx_ta_highlow52w_b5h_tzxo_5pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b10h_tzxo_10pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b15h_tzxo_15pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b20h_tzxo_20pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b30h_tzxo_30pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b40h_tzxo_40pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b50h_tzxo_50pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b60h_tzxo_60pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b70h_tzxo_70pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b80h_tzxo_80pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b90h_tzxo_90pct_or_more_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b0to3h_tzxo_0minus3pct_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b0to5h_tzxo_0minus5pct_below_High
        enum_tzxqa_f_xx_ta_highlow52w_b0to10h_tzxo_0minus10pct_below_High
        enum_tzxqa_f_xx_ta_highlow52w_a5h_tzxo_5pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a10h_tzxo_10pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a15h_tzxo_15pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a20h_tzxo_20pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a30h_tzxo_30pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a40h_tzxo_40pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a50h_tzxo_50pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a60h_tzxo_60pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a70h_tzxo_70pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a80h_tzxo_80pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a90h_tzxo_90pct_or_more_above_Low
        ''' <summary>
        ''' This member sends "ta_highlow52w_a100h" and is shown as "100% or more above Low".
        ''' </summary>
        enum_tzxqa_f_xx_ta_highlow52w_a100h_tzxo_100pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a120h_tzxo_120pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a150h_tzxo_150pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a200h_tzxo_200pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a300h_tzxo_300pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a500h_tzxo_500pct_or_more_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a0to3h_tzxo_0minus3pct_above_Low
        enum_tzxqa_f_xx_ta_highlow52w_a0to5h_tzxo_0minus5pct_above_Low

    End Enum
    Public Enum EnumPattern
        enum_tzxqa_f_xx_ta_pattern__tzxo_Any
        enum_tzxqa_f_xx_ta_pattern_horizontal_tzxo_Horizontal_SslashR
        enum_tzxqa_f_xx_ta_pattern_horizontal2_tzxo_Horizontal_SslashR_Strong
        enum_tzxqa_f_xx_ta_pattern_tlresistance_tzxo_TL_Resistance
        enum_tzxqa_f_xx_ta_pattern_tlresistance2_tzxo_TL_Resistance_Strong
        enum_tzxqa_f_xx_ta_pattern_tlsupport_tzxo_TL_Support
        enum_tzxqa_f_xx_ta_pattern_tlsupport2_tzxo_TL_Support_Strong
        enum_tzxqa_f_xx_ta_pattern_wedgeup_tzxo_Wedge_Up
        enum_tzxqa_f_xx_ta_pattern_wedgeup2_tzxo_Wedge_Up_Strong
        enum_tzxqa_f_xx_ta_pattern_wedgedown_tzxo_Wedge_Down
        enum_tzxqa_f_xx_ta_pattern_wedgedown2_tzxo_Wedge_Down_Strong
        enum_tzxqa_f_xx_ta_pattern_wedgeresistance_tzxo_Triangle_Ascending
        enum_tzxqa_f_xx_ta_pattern_wedgeresistance2_tzxo_Triangle_Ascending_Strong
        enum_tzxqa_f_xx_ta_pattern_wedgesupport_tzxo_Triangle_Descending
        enum_tzxqa_f_xx_ta_pattern_wedgesupport2_tzxo_Triangle_Descending_Strong
        enum_tzxqa_f_xx_ta_pattern_wedge_tzxo_Wedge
        enum_tzxqa_f_xx_ta_pattern_wedge2_tzxo_Wedge_Strong
        enum_tzxqa_f_xx_ta_pattern_channelup_tzxo_Channel_Up
        enum_tzxqa_f_xx_ta_pattern_channelup2_tzxo_Channel_Up_Strong
        enum_tzxqa_f_xx_ta_pattern_channeldown_tzxo_Channel_Down
        enum_tzxqa_f_xx_ta_pattern_channeldown2_tzxo_Channel_Down_Strong
        enum_tzxqa_f_xx_ta_pattern_channel_tzxo_Channel
        enum_tzxqa_f_xx_ta_pattern_channel2_tzxo_Channel_Strong
        enum_tzxqa_f_xx_ta_pattern_doubletop_tzxo_Double_Top
        enum_tzxqa_f_xx_ta_pattern_doublebottom_tzxo_Double_Bottom
        enum_tzxqa_f_xx_ta_pattern_multipletop_tzxo_Multiple_Top
        enum_tzxqa_f_xx_ta_pattern_multiplebottom_tzxo_Multiple_Bottom
        enum_tzxqa_f_xx_ta_pattern_headandshoulders_tzxo_Head__and__Shoulders
        enum_tzxqa_f_xx_ta_pattern_headandshouldersinv_tzxo_Head__and__Shoulders_Inverse

    End Enum
    ''' <summary>
    ''' Value 1 sends "ta_candlestick_lls" and is shown as "Long Lower Shadow". The short token
    ''' codes are sent exactly as written.
    ''' </summary>
    Public Enum EnumCandles
        enum_tzxqa_f_xx_ta_candlestick__tzxo_Any
        enum_tzxqa_f_xx_ta_candlestick_lls_tzxo_Long_Lower_Shadow
        enum_tzxqa_f_xx_ta_candlestick_lus_tzxo_Long_Upper_Shadow
        enum_tzxqa_f_xx_ta_candlestick_h_tzxo_Hammer
        enum_tzxqa_f_xx_ta_candlestick_ih_tzxo_Inverted_Hammer
        enum_tzxqa_f_xx_ta_candlestick_stw_tzxo_Spinning_Top_White
        enum_tzxqa_f_xx_ta_candlestick_stb_tzxo_Spinning_Top_Black
        enum_tzxqa_f_xx_ta_candlestick_d_tzxo_Doji
        enum_tzxqa_f_xx_ta_candlestick_dd_tzxo_Dragonfly_Doji
        enum_tzxqa_f_xx_ta_candlestick_gd_tzxo_Gravestone_Doji
        enum_tzxqa_f_xx_ta_candlestick_mw_tzxo_Marubozu_White
        enum_tzxqa_f_xx_ta_candlestick_mb_tzxo_Marubozu_Black

    End Enum
    ''' <summary>
    ''' "dollarsign" becomes "$" in labels. "dollarsign1_to_dollarsign5" is shown as "$1 to $5",
    ''' with token "sh_price_1to5".
    ''' </summary>
    Public Enum EnumPrice
        enum_tzxqa_f_xx_sh_price__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "sh_price_u1" and is shown as "Under $1".
        ''' </summary>
        enum_tzxqa_f_xx_sh_price_u1_tzxo_Under_dollarsign1
        enum_tzxqa_f_xx_sh_price_u2_tzxo_Under_dollarsign2
        enum_tzxqa_f_xx_sh_price_u3_tzxo_Under_dollarsign3
        enum_tzxqa_f_xx_sh_price_u4_tzxo_Under_dollarsign4
        enum_tzxqa_f_xx_sh_price_u5_tzxo_Under_dollarsign5
        enum_tzxqa_f_xx_sh_price_u7_tzxo_Under_dollarsign7
        enum_tzxqa_f_xx_sh_price_u10_tzxo_Under_dollarsign10
        enum_tzxqa_f_xx_sh_price_u15_tzxo_Under_dollarsign15
        enum_tzxqa_f_xx_sh_price_u20_tzxo_Under_dollarsign20
        enum_tzxqa_f_xx_sh_price_u30_tzxo_Under_dollarsign30
        enum_tzxqa_f_xx_sh_price_u40_tzxo_Under_dollarsign40
        enum_tzxqa_f_xx_sh_price_u50_tzxo_Under_dollarsign50
        enum_tzxqa_f_xx_sh_price_o1_tzxo_Over_dollarsign1
        enum_tzxqa_f_xx_sh_price_o2_tzxo_Over_dollarsign2
        enum_tzxqa_f_xx_sh_price_o3_tzxo_Over_dollarsign3
        enum_tzxqa_f_xx_sh_price_o4_tzxo_Over_dollarsign4
        enum_tzxqa_f_xx_sh_price_o5_tzxo_Over_dollarsign5
        enum_tzxqa_f_xx_sh_price_o7_tzxo_Over_dollarsign7
        enum_tzxqa_f_xx_sh_price_o10_tzxo_Over_dollarsign10
        enum_tzxqa_f_xx_sh_price_o15_tzxo_Over_dollarsign15
        enum_tzxqa_f_xx_sh_price_o20_tzxo_Over_dollarsign20
        enum_tzxqa_f_xx_sh_price_o30_tzxo_Over_dollarsign30
        enum_tzxqa_f_xx_sh_price_o40_tzxo_Over_dollarsign40
        enum_tzxqa_f_xx_sh_price_o50_tzxo_Over_dollarsign50
        enum_tzxqa_f_xx_sh_price_o60_tzxo_Over_dollarsign60
        enum_tzxqa_f_xx_sh_price_o70_tzxo_Over_dollarsign70
        enum_tzxqa_f_xx_sh_price_o80_tzxo_Over_dollarsign80
        enum_tzxqa_f_xx_sh_price_o90_tzxo_Over_dollarsign90
        enum_tzxqa_f_xx_sh_price_o100_tzxo_Over_dollarsign100
        enum_tzxqa_f_xx_sh_price_1to5_tzxo_dollarsign1_to_dollarsign5
        enum_tzxqa_f_xx_sh_price_1to10_tzxo_dollarsign1_to_dollarsign10
        enum_tzxqa_f_xx_sh_price_1to20_tzxo_dollarsign1_to_dollarsign20
        enum_tzxqa_f_xx_sh_price_5to10_tzxo_dollarsign5_to_dollarsign10
        enum_tzxqa_f_xx_sh_price_5to20_tzxo_dollarsign5_to_dollarsign20
        enum_tzxqa_f_xx_sh_price_5to50_tzxo_dollarsign5_to_dollarsign50

    End Enum
    ''' <summary>
    ''' "decimal" is replaced in both token and label.
    ''' "enum_tzxqa_f_xx_ta_beta_o0decimal5_tzxo_Over_0decimal5" sends "ta_beta_o0.5" and shows
    ''' "Over 0.5".
    ''' </summary>
    Public Enum EnumBeta
        enum_tzxqa_f_xx_ta_beta__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "ta_beta_u0" and is shown as "Under 0". No decimal replacement applies
        ''' here, because the name holds no "decimal".
        ''' </summary>
        enum_tzxqa_f_xx_ta_beta_u0_tzxo_Under_0
        enum_tzxqa_f_xx_ta_beta_u0decimal5_tzxo_Under_0decimal5
        enum_tzxqa_f_xx_ta_beta_u1_tzxo_Under_1
        enum_tzxqa_f_xx_ta_beta_u1decimal5_tzxo_Under_1decimal5
        enum_tzxqa_f_xx_ta_beta_u2_tzxo_Under_2
        enum_tzxqa_f_xx_ta_beta_o0_tzxo_Over_0
        enum_tzxqa_f_xx_ta_beta_o0decimal5_tzxo_Over_0decimal5
        enum_tzxqa_f_xx_ta_beta_o1_tzxo_Over_1
        enum_tzxqa_f_xx_ta_beta_o1decimal5_tzxo_Over_1decimal5
        enum_tzxqa_f_xx_ta_beta_o2_tzxo_Over_2
        enum_tzxqa_f_xx_ta_beta_o2decimal5_tzxo_Over_2decimal5
        enum_tzxqa_f_xx_ta_beta_o3_tzxo_Over_3
        enum_tzxqa_f_xx_ta_beta_o4_tzxo_Over_4
        ''' <summary>
        ''' This member is shown as "0 to 0.5" and sends "ta_beta_0to0.5". The decimal swap applies
        ''' to both parts.
        ''' </summary>
        enum_tzxqa_f_xx_ta_beta_0to0decimal5_tzxo_0_to_0decimal5
        enum_tzxqa_f_xx_ta_beta_0to1_tzxo_0_to_1
        enum_tzxqa_f_xx_ta_beta_0decimal5to1_tzxo_0decimal5_to_1
        enum_tzxqa_f_xx_ta_beta_0decimal5to1decimal5_tzxo_0decimal5_to_1decimal5
        enum_tzxqa_f_xx_ta_beta_1to1decimal5_tzxo_1_to_1decimal5
        enum_tzxqa_f_xx_ta_beta_1to2_tzxo_1_to_2

    End Enum
    Public Enum EnumATR
        enum_tzxqa_f_xx_ta_averagetruerange__tzxo_Any
        enum_tzxqa_f_xx_ta_averagetruerange_o0decimal25_tzxo_Over_0decimal25
        enum_tzxqa_f_xx_ta_averagetruerange_o0decimal5_tzxo_Over_0decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_o0decimal75_tzxo_Over_0decimal75
        enum_tzxqa_f_xx_ta_averagetruerange_o1_tzxo_Over_1
        enum_tzxqa_f_xx_ta_averagetruerange_o1decimal5_tzxo_Over_1decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_o2_tzxo_Over_2
        enum_tzxqa_f_xx_ta_averagetruerange_o2decimal5_tzxo_Over_2decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_o3_tzxo_Over_3
        enum_tzxqa_f_xx_ta_averagetruerange_o3decimal5_tzxo_Over_3decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_o4_tzxo_Over_4
        enum_tzxqa_f_xx_ta_averagetruerange_o4decimal5_tzxo_Over_4decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_o5_tzxo_Over_5
        ''' <summary>
        ''' This member sends "ta_averagetruerange_u0.25" and is shown as "Under 0.25".
        ''' </summary>
        enum_tzxqa_f_xx_ta_averagetruerange_u0decimal25_tzxo_Under_0decimal25
        enum_tzxqa_f_xx_ta_averagetruerange_u0decimal5_tzxo_Under_0decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_u0decimal75_tzxo_Under_0decimal75
        enum_tzxqa_f_xx_ta_averagetruerange_u1_tzxo_Under_1
        enum_tzxqa_f_xx_ta_averagetruerange_u1decimal5_tzxo_Under_1decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_u2_tzxo_Under_2
        enum_tzxqa_f_xx_ta_averagetruerange_u2decimal5_tzxo_Under_2decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_u3_tzxo_Under_3
        enum_tzxqa_f_xx_ta_averagetruerange_u3decimal5_tzxo_Under_3decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_u4_tzxo_Under_4
        enum_tzxqa_f_xx_ta_averagetruerange_u4decimal5_tzxo_Under_4decimal5
        enum_tzxqa_f_xx_ta_averagetruerange_u5_tzxo_Under_5

    End Enum
    Public Enum EnumAverageVolume
        enum_tzxqa_f_xx_sh_avgvol__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "sh_avgvol_u50" and is shown as "Under 50K". The "K" and "M" suffixes are
        ''' part of the label text and are not replaced.
        ''' </summary>
        enum_tzxqa_f_xx_sh_avgvol_u50_tzxo_Under_50K
        enum_tzxqa_f_xx_sh_avgvol_u100_tzxo_Under_100K
        enum_tzxqa_f_xx_sh_avgvol_u500_tzxo_Under_500K
        enum_tzxqa_f_xx_sh_avgvol_u750_tzxo_Under_750K
        enum_tzxqa_f_xx_sh_avgvol_u1000_tzxo_Under_1M
        enum_tzxqa_f_xx_sh_avgvol_o50_tzxo_Over_50K
        enum_tzxqa_f_xx_sh_avgvol_o100_tzxo_Over_100K
        enum_tzxqa_f_xx_sh_avgvol_o200_tzxo_Over_200K
        enum_tzxqa_f_xx_sh_avgvol_o300_tzxo_Over_300K
        enum_tzxqa_f_xx_sh_avgvol_o400_tzxo_Over_400K
        enum_tzxqa_f_xx_sh_avgvol_o500_tzxo_Over_500K
        enum_tzxqa_f_xx_sh_avgvol_o750_tzxo_Over_750K
        enum_tzxqa_f_xx_sh_avgvol_o1000_tzxo_Over_1M
        enum_tzxqa_f_xx_sh_avgvol_o2000_tzxo_Over_2M
        ''' <summary>
        ''' This member sends "sh_avgvol_100to500" and is shown as "100K to 500K".
        ''' </summary>
        enum_tzxqa_f_xx_sh_avgvol_100to500_tzxo_100K_to_500K
        enum_tzxqa_f_xx_sh_avgvol_100to1000_tzxo_100K_to_1M
        enum_tzxqa_f_xx_sh_avgvol_500to1000_tzxo_500K_to_1M
        enum_tzxqa_f_xx_sh_avgvol_500to10000_tzxo_500K_to_10M

    End Enum
    Public Enum EnumCurrentVolume
        enum_tzxqa_f_xx_sh_curvol__tzxo_Any
        enum_tzxqa_f_xx_sh_curvol_u50_tzxo_Under_50K
        enum_tzxqa_f_xx_sh_curvol_u100_tzxo_Under_100K
        enum_tzxqa_f_xx_sh_curvol_u500_tzxo_Under_500K
        enum_tzxqa_f_xx_sh_curvol_u750_tzxo_Under_750K
        enum_tzxqa_f_xx_sh_curvol_u1000_tzxo_Under_1M
        ''' <summary>
        ''' Value 6 sends "sh_curvol_o0" and is shown as "Over 0". It is a real filter, unlike the
        ''' Any member at value 0.
        ''' </summary>
        enum_tzxqa_f_xx_sh_curvol_o0_tzxo_Over_0
        enum_tzxqa_f_xx_sh_curvol_o50_tzxo_Over_50K
        enum_tzxqa_f_xx_sh_curvol_o100_tzxo_Over_100K
        enum_tzxqa_f_xx_sh_curvol_o200_tzxo_Over_200K
        enum_tzxqa_f_xx_sh_curvol_o300_tzxo_Over_300K
        enum_tzxqa_f_xx_sh_curvol_o400_tzxo_Over_400K
        enum_tzxqa_f_xx_sh_curvol_o500_tzxo_Over_500K
        enum_tzxqa_f_xx_sh_curvol_o750_tzxo_Over_750K
        enum_tzxqa_f_xx_sh_curvol_o1000_tzxo_Over_1M
        enum_tzxqa_f_xx_sh_curvol_o2000_tzxo_Over_2M
        enum_tzxqa_f_xx_sh_curvol_o5000_tzxo_Over_5M
        enum_tzxqa_f_xx_sh_curvol_o10000_tzxo_Over_10M
        enum_tzxqa_f_xx_sh_curvol_o20000_tzxo_Over_20M

    End Enum
    ''' <summary>
    ''' Order here sets the values and so the list order. Members are not sorted by threshold: all
    ''' the Over options come before all the Under options.
    ''' </summary>
    Public Enum EnumRelativeVolume
        enum_tzxqa_f_xx_sh_relvol__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "sh_relvol_o10". It is listed first after Any even though it is the
        ''' highest Over threshold.
        ''' </summary>
        enum_tzxqa_f_xx_sh_relvol_o10_tzxo_Over_10
        enum_tzxqa_f_xx_sh_relvol_o5_tzxo_Over_5
        enum_tzxqa_f_xx_sh_relvol_o3_tzxo_Over_3
        enum_tzxqa_f_xx_sh_relvol_o2_tzxo_Over_2
        enum_tzxqa_f_xx_sh_relvol_o1decimal5_tzxo_Over_1decimal5
        enum_tzxqa_f_xx_sh_relvol_o1_tzxo_Over_1
        enum_tzxqa_f_xx_sh_relvol_o0decimal75_tzxo_Over_0decimal75
        enum_tzxqa_f_xx_sh_relvol_o0decimal5_tzxo_Over_0decimal5
        enum_tzxqa_f_xx_sh_relvol_o0decimal25_tzxo_Over_0decimal25
        enum_tzxqa_f_xx_sh_relvol_u2_tzxo_Under_2
        enum_tzxqa_f_xx_sh_relvol_u1decimal5_tzxo_Under_1decimal5
        enum_tzxqa_f_xx_sh_relvol_u1_tzxo_Under_1
        enum_tzxqa_f_xx_sh_relvol_u0decimal75_tzxo_Under_0decimal75
        enum_tzxqa_f_xx_sh_relvol_u0decimal5_tzxo_Under_0decimal5
        enum_tzxqa_f_xx_sh_relvol_u0decimal25_tzxo_Under_0decimal25
        ''' <summary>
        ''' Value 16, the last member, sends "sh_relvol_u0.1" and is shown as "Under 0.1".
        ''' </summary>
        enum_tzxqa_f_xx_sh_relvol_u0decimal1_tzxo_Under_0decimal1

    End Enum
    Public Enum EnumCountry
        enum_tzxqa_f_xx_geo__tzxo_Any
        enum_tzxqa_f_xx_geo_usa_tzxo_USA
        ''' <summary>
        ''' Value 2 sends "geo_notusa" and is shown as "Foreign ex USA".
        ''' </summary>
        enum_tzxqa_f_xx_geo_notusa_tzxo_Foreign_ex_USA
        enum_tzxqa_f_xx_geo_asia_tzxo_Asia
        enum_tzxqa_f_xx_geo_europe_tzxo_Europe
        enum_tzxqa_f_xx_geo_latinamerica_tzxo_Latin_America
        enum_tzxqa_f_xx_geo_bric_tzxo_BRIC
        enum_tzxqa_f_xx_geo_argentina_tzxo_Argentina
        enum_tzxqa_f_xx_geo_australia_tzxo_Australia
        enum_tzxqa_f_xx_geo_bahamas_tzxo_Bahamas
        enum_tzxqa_f_xx_geo_belgium_tzxo_Belgium
        enum_tzxqa_f_xx_geo_benelux_tzxo_BeNeLux
        enum_tzxqa_f_xx_geo_bermuda_tzxo_Bermuda
        enum_tzxqa_f_xx_geo_brazil_tzxo_Brazil
        enum_tzxqa_f_xx_geo_britishvirginislands_tzxo_British_Virgin_Islands
        enum_tzxqa_f_xx_geo_canada_tzxo_Canada
        enum_tzxqa_f_xx_geo_caymanislands_tzxo_Cayman_Islands
        enum_tzxqa_f_xx_geo_channelislands_tzxo_Channel_Islands
        enum_tzxqa_f_xx_geo_chile_tzxo_Chile
        enum_tzxqa_f_xx_geo_china_tzxo_China
        ''' <summary>
        ''' The doubled underscores give "China  and  Hong Kong" with two spaces around "and". The
        ''' token is "geo_chinahongkong".
        ''' </summary>
        enum_tzxqa_f_xx_geo_chinahongkong_tzxo_China__and__Hong_Kong
        enum_tzxqa_f_xx_geo_colombia_tzxo_Colombia
        enum_tzxqa_f_xx_geo_cyprus_tzxo_Cyprus
        enum_tzxqa_f_xx_geo_denmark_tzxo_Denmark
        enum_tzxqa_f_xx_geo_finland_tzxo_Finland
        enum_tzxqa_f_xx_geo_france_tzxo_France
        enum_tzxqa_f_xx_geo_germany_tzxo_Germany
        enum_tzxqa_f_xx_geo_greece_tzxo_Greece
        enum_tzxqa_f_xx_geo_hongkong_tzxo_Hong_Kong
        enum_tzxqa_f_xx_geo_hungary_tzxo_Hungary
        enum_tzxqa_f_xx_geo_iceland_tzxo_Iceland
        enum_tzxqa_f_xx_geo_india_tzxo_India
        enum_tzxqa_f_xx_geo_indonesia_tzxo_Indonesia
        enum_tzxqa_f_xx_geo_ireland_tzxo_Ireland
        enum_tzxqa_f_xx_geo_israel_tzxo_Israel
        enum_tzxqa_f_xx_geo_italy_tzxo_Italy
    End Enum
    Public Enum EnumEarningsDate
        enum_tzxqa_f_xx_earningsdate__tzxo_Any
        enum_tzxqa_f_xx_earningsdate_today_tzxo_Today
        ''' <summary>
        ''' Value 2 sends "earningsdate_todaybefore" and is shown as "Today Before Market Open".
        ''' </summary>
        enum_tzxqa_f_xx_earningsdate_todaybefore_tzxo_Today_Before_Market_Open
        enum_tzxqa_f_xx_earningsdate_todayafter_tzxo_Today_After_Market_Close
        enum_tzxqa_f_xx_earningsdate_tomorrow_tzxo_Tomorrow
        enum_tzxqa_f_xx_earningsdate_tomorrowbefore_tzxo_Tomorrow_Before_Market_Open
        enum_tzxqa_f_xx_earningsdate_tomorrowafter_tzxo_Tomorrow_After_Market_Close
        enum_tzxqa_f_xx_earningsdate_yesterday_tzxo_Yesterday
        enum_tzxqa_f_xx_earningsdate_yesterdaybefore_tzxo_Yesterday_Before_Market_Open
        enum_tzxqa_f_xx_earningsdate_yesterdayafter_tzxo_Yesterday_After_Market_Close
        enum_tzxqa_f_xx_earningsdate_nextdays5_tzxo_Next_5_Days
        enum_tzxqa_f_xx_earningsdate_prevdays5_tzxo_Previous_5_Days
        enum_tzxqa_f_xx_earningsdate_thisweek_tzxo_This_Week
        enum_tzxqa_f_xx_earningsdate_nextweek_tzxo_Next_Week
        enum_tzxqa_f_xx_earningsdate_prevweek_tzxo_Previous_Week
        enum_tzxqa_f_xx_earningsdate_thismonth_tzxo_This_Month
    End Enum
    Public Enum EnumAnalystRecommendations
        enum_tzxqa_f_xx_an_recom__tzxo_Any
        ''' <summary>
        ''' Value 1 sends "an_recom_strongbuy" and is shown as "Strong Buy 1".
        ''' </summary>
        enum_tzxqa_f_xx_an_recom_strongbuy_tzxo_Strong_Buy_1
        enum_tzxqa_f_xx_an_recom_buybetter_tzxo_Buy_or_better
        enum_tzxqa_f_xx_an_recom_buy_tzxo_Buy
        enum_tzxqa_f_xx_an_recom_hold_tzxo_Hold
        enum_tzxqa_f_xx_an_recom_sell_tzxo_Sell
        enum_tzxqa_f_xx_an_recom_sellworse_tzxo_Sell_or_worse
        ''' <summary>
        ''' Value 7, the last member, sends "an_recom_strongsell" and is shown as "Strong Sell 5".
        ''' </summary>
        enum_tzxqa_f_xx_an_recom_strongsell_tzxo_Strong_Sell_5
    End Enum

    ''' <summary>
    ''' Builds the address from the current property values in a fixed order: the base, then v, then
    ''' r only past page 1, then s unless Signal is 0, then f only when some criterion is set.
    ''' Example: on page 1, with Sector at Technology and everything else at its default, the result
    ''' is the base followed by "?v=111&amp;s=ta_topgainers&amp;f=sec_technology".
    ''' </summary>
    Friend Function GetURL() As String

        ' The check below compares this flag with "name contains f_xx_". While it is True, only
        ' filter-style names are kept. Setting it to False would keep only names without that
        ' marker.
        Dim ShowExtraLevels As Boolean = True

        Dim URL As String = ""
        URL = "http://finviz.com/screener.ashx"

        ' Each tagged property adds at most one token to this list. Nothing sorts, merges or
        ' removes tokens afterwards.
        Dim Filters As New List(Of String)

        ' Type.GetProperties has no guaranteed order, so the order of tokens in the f parameter
        ' follows reflection and not the declaration order.
        For Each p In Me.GetType.GetProperties
            ' Properties of non-enum types, including those inherited from the base input type,
            ' are passed over here before any attribute lookup.
            If p.PropertyType.IsEnum Then
                ' Only properties carrying the category attribute become filters. Signal, View and
                ' Criteria_Group are enums too, but are skipped here; Signal goes into the s
                ' parameter instead.
                If Attribute.IsDefined(p, GetType(FinScanCriteriaCategory), False) Then

                    ' The value doubles as an index into the member names. This holds only for
                    ' enums whose values run 0, 1, 2, ... without gaps. Zero is the Any member and
                    ' is never sent.
                    Dim id = CInt(GetValueByName(p.Name))
                    If id <> 0 Then

                        ' GetEnumNames returns names in value order, so name index equals value
                        ' for these implicitly numbered enums.
                        Dim v = p.PropertyType.GetEnumNames()(id)
                        ' Both sides are upper-cased, so the marker match ignores case.
                        If ShowExtraLevels = v.ToUpper().Contains("f_xx_".ToUpper()) Then
                            ' Example: Sector at value 8 gives the name
                            ' "enum_tzxqa_f_xx_sec_technology_tzxo_Technology". GetFilName keeps
                            ' the part before "_tzxo_" and then the part after "f_xx_", so
                            ' "sec_technology" is added.
                            Filters.Add(GetFilName(v, "f_xx_"))
                        End If
                    End If
                End If
            End If
        Next


        ' The view goes first with "?", so every later parameter uses "&".
        URL += "?v=" & View
        ' Page 1 sends no r parameter. A value of 0 or below is treated the same way.
        If SelectedPage > 1 Then
            ' Arithmetic binds tighter than "&", so the row is computed first. Rows come 20 per
            ' page and start at 1: page 2 gives "&r=21", page 3 gives "&r=41".
            URL += "&r=" & (CInt(SelectedPage) * 20) - 20 + 1
        End If

        ' Skipping zero is required, not only tidy. The None member's name has nothing after
        ' "s_xx_" before "_tzxo_", so the prefix split in GetFilName finds no second part and
        ' throws.
        If Signal <> 0 Then
            ' Enum ToString yields the member name, unlike the "&" concatenation used for View,
            ' which yields the number.
            URL += "&s=" & GetFilName(Signal.ToString, "s_xx_")
        End If
        ' When every criterion is Any, the f parameter is left out entirely. Otherwise tokens are
        ' comma-joined, for example "&f=sec_technology,ta_rsi_os30".
        If Filters.Any Then
            ' The Select is an identity projection, so the tokens are joined exactly as added and
            ' in the loop's order. No URL encoding is applied, so a token such as "ta_beta_o0.5"
            ' is sent with its dot as written.
            URL += "&f=" & String.Join(",", Filters.Select(Function(x) x).ToArray)
        End If

        Return URL
    End Function


    ''' <summary>
    ''' For any property name other than Criteria_Group, the returned rule lists nothing to show or
    ''' hide.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        ' A new rule object is built on each call. The result reflects only the Criteria_Group
        ' value at that moment, and nothing carries over from an earlier call.
        Dim ret As New DataFormDisplayRule
        Dim ShowProperties As New List(Of String)
        Dim HideProperties As New List(Of String)

        ' Only the name of the property marked FormDisplayTrigger is handled. Any other name skips
        ' the loop and returns the empty rule.
        Select Case PropertyName
            Case "Criteria_Group"

                ' Every criteria property lands in exactly one of the two lists, so switching
                ' groups both reveals one set and hides the other.
                For Each p In Me.GetType.GetProperties
                    ' These are the same two tests GetURL uses. The properties shown or hidden
                    ' here are therefore exactly the ones that can add filter tokens.
                    If p.PropertyType.IsEnum Then
                        If Attribute.IsDefined(p, GetType(FinScanCriteriaCategory), False) Then
                            ' No property is tagged with All, so All is handled by the second
                            ' test: it shows every criteria property. Descriptive or Technical
                            ' shows only properties whose Category matches.
                            If CType(Attribute.GetCustomAttribute(p, GetType(FinScanCriteriaCategory), False), FinScanCriteriaCategory).Category = Criteria_Group OrElse Criteria_Group = EnumCriteriaGroupType.All Then
                                ' Example: with Criteria_Group set to Technical, RSI_14 has
                                ' Category Technical and is added to the show list.
                                ret.ShowProperties.Add(p.Name)
                            Else
                                ' With Technical chosen, Sector lands here. Hiding affects only
                                ' the form: GetURL never reads Criteria_Group, so a hidden
                                ' property with a non-Any value is still sent.
                                ret.HideProperties.Add(p.Name)
                            End If
                        End If
                    End If

                Next

        End Select
        Return ret
    End Function


    ''' <summary>
    ''' Returns (key, label) pairs for the drop-down of an enum property. The key is the value as
    ''' text, and the label is decoded from the member name. A non-enum property gives an empty
    ''' list.
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements garleDor.Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Dim ret As New List(Of KeyValuePair(Of String, String))


        Select Case PropertyName


            ' This name deliberately yields an empty list.
            Case "NoneListed"

            Case Else
                ' For "Signal" the list holds 34 entries, keyed "0" to "33", the first labelled
                ' "None all stocks". For "Exchange" it holds four entries, from "0" Any to "3"
                ' NYSE.
                Dim p = GetPropertyInfo(PropertyName)

                ' GetPropertyInfo is expected to find the property. The enum check only filters
                ' out non-enum types.
                If p.PropertyType.IsEnum Then
                    Dim i As Integer
                    ' GetEnumValues returns values in ascending order, so every criteria drop-down
                    ' lists its Any member first and the rest in declaration order.
                    For Each v In p.PropertyType.GetEnumValues
                        ' The label lookup indexes names by value, so this is valid only for
                        ' gapless enums numbered from 0. Criteria_Group and View would not fit.
                        ' Example: value 1 of EnumExchange gives key "1" and label "AMEX".
                        ret.Add(New KeyValuePair(Of String, String)(CStr(v), GetFilName(p.PropertyType, CInt(v))))
                        i += 1
                    Next
                End If

        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Turns a member name into its display label. The text after "tzxo" has underscores turned
    ''' into spaces and is trimmed, then word codes are swapped: decimal ".", dollarsign "$", minus
    ''' "-", plus "+", pct "%", "Greater Than" "&gt;". "enum_tzxqa_f_xx_sec_tzxo_Any" gives "Any".
    ''' The replacements are plain substring swaps, so any label word containing one of these codes
    ''' is rewritten too. Every name must contain "tzxo", or indexing the split result throws.
    ''' </summary>
    Private Function GetFilName(ByVal EnumType As System.Type, ByVal Index As Integer) As String
        ' Underscores are replaced before the word codes, which is why the last swap looks for
        ' "Greater Than" with a space. Examples: "Week___Over_3pct" becomes "Week   Over 3%", and
        ' "Not_Oversold_Greater_Than50" becomes "Not Oversold >50".
        Return EnumType.GetEnumNames()(Index).Split(New String() {"tzxo"}, StringSplitOptions.None)(1).Replace("_", " ").Trim.Replace("decimal", ".").Replace("dollarsign", "$").Replace("minus", "-").Replace("plus", "+").Replace("pct", "%").Replace("Greater Than", ">")
    End Function

    ''' <summary>
    ''' Extracts the query token from a member name. It needs both "_tzxo_" and the given prefix,
    ''' with text after the prefix. The example name gives "sh_opt_optionshort".
    ''' </summary>
    Private Function GetFilName(ByVal Value As String, ByVal Prefix As String) As String 'enum_tzxqa_f_xx_sh_opt_optionshort_tzxo_Optionable_and_shortable
        ' The part before "_tzxo_" holds the token. The label after it is discarded.
        Value = Value.Split(New String() {"_tzxo_"}, StringSplitOptions.None)(0)
        ' The part after the prefix is the token. An empty token comes back as "", and a name with
        ' nothing after the prefix throws here.
        Value = Value.Split(New String() {Prefix}, StringSplitOptions.None)(1)
        ' Only "decimal" is decoded in tokens. "sh_relvol_o1decimal5" becomes "sh_relvol_o1.5",
        ' and the other label codes never appear in tokens.
        Value = Value.Replace("decimal", ".")
        ' For an Any member the result would be either empty or a bare stem: "" for EnumExchange
        ' and "sec" for EnumSector. GetURL passes no value-0 member here, so neither reaches the
        ' address.
        Return Value
    End Function


End Class

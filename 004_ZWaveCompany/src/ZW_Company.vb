' Translates numeric maker codes into display text. The nested MFG enum gives each maker code a
' member whose LongName and ShortName attributes carry the two display strings. NameShort and
' NameLong take an MFG value, optionally with a product type and product id, and return one of
' those strings. Both functions run the same single test, which shows one Express Controls product
' under BravoBex's names; otherwise they read the text of the value passed in. The class holds no
' fields, so calls share no state and can be made in any order, and maker codes run from 0 up to
' 21076 with many gaps, with 65535 kept for Not_Defined.
Imports VB = Microsoft.VisualBasic
''' <summary>
''' Shared lookup from maker codes to display names. Every member is Shared, so callers never need
''' an instance.
''' </summary>
<Serializable()> Public Class ZW_Company
  ''' <summary>
  ''' Each member's value is the maker code, and its two attributes hold the text shown for it. The
  ''' codes are not contiguous: 13, 14, 21, 36 and 39, among others, have no member, so an MFG
  ''' converted from such a number matches no entry here. Each code must appear only once, because
  ''' two members with the same value compare equal and could not be told apart by code. The
  ''' underlying type is Integer, so a code above 65535 would still compile.
  ''' </summary>
  <Serializable()> Enum MFG
    ''' <summary>
    ''' Zero is the default of an unassigned MFG field or variable, so one that was never set reads
    ''' as Sigma_Designs rather than Not_Defined.
    ''' </summary>
    <LongName("Sigma Designs"), ShortName("Sigma")> Sigma_Designs = 0
    ''' <summary>
    ''' Codes 1 through 12 follow one another without a break, so every number in that run maps to a
    ''' named member; ConvergeX at 15 is where the run picks up again.
    ''' </summary>
    <LongName("ACT - Advanced Control Technologies"), ShortName("ACT")> ACT = 1
    <LongName("Danfoss"), ShortName("Danfoss")> Danfoss = 2
    <LongName("Wrap"), ShortName("Wrap")> Wrap = 3
    <LongName("Exhausto"), ShortName("Exhausto")> Exhausto = 4
    <LongName("Intermatic"), ShortName("Intermatic")> Intermatic = 5
    <LongName("Intel"), ShortName("Intel")> Intel = 6
    <LongName("Vimar CRS"), ShortName("Vimar CRS")> Vimar_CRS = 7
    <LongName("Wayne Dalton"), ShortName("Wayne Dalton")> Wayne_Dalton = 8
    <LongName("Sylvania"), ShortName("Sylvania")> Sylvania = 9
    <LongName("Techniku"), ShortName("Techniku")> Techniku = 10
    <LongName("CasaWorks"), ShortName("CasaWorks")> CasaWorks = 11
    ''' <summary>
    ''' NameShort and NameLong also return this member's text for one Express_Controls product (code
    ''' 30, product type 4, product id 1). Editing these two strings therefore renames that product
    ''' as well as devices reporting code 12.
    ''' </summary>
    <LongName("BravoBex Technologies LLC"), ShortName("BravoBex")> BravoBex = 12
    <LongName("ConvergeX Ltd."), ShortName("ConvergeX")> ConvergeX = 15
    <LongName("Residential Control Systems Inc. (RCS)"), ShortName("RCS")> RCS = 16
    <LongName("iCOM Technology b.v."), ShortName("iCOM Tech")> iCOM_Technology = 17
    <LongName("Tell It Online"), ShortName("Tell It Online")> Tell_It_Online = 18
    <LongName("Internet Dom"), ShortName("Internet Dom")> Internet_Dom = 19
    <LongName("Cyberhouse"), ShortName("Cyberhouse")> Cyberhouse = 20
    <LongName("PowerLynx"), ShortName("PowerLynx")> PowerLynx = 22
    <LongName("HiTech Automation"), ShortName("HiTech Automation")> HiTech_Automation = 23
    <LongName("Balboa Instruments"), ShortName("Balboa Inst.")> Balboa_Instruments = 24
    <LongName("ControlThink LC"), ShortName("ControlThink")> ControlThink = 25
    ''' <summary>
    ''' The short name "Cooper" of Cooper_Lighting (121) is a prefix of "Cooper Wiring" here, so a
    ''' starts-with match on the short text finds both, and only the codes 26 and 121 keep the two
    ''' makers apart.
    ''' </summary>
    <LongName("Cooper Wiring Devices"), ShortName("Cooper Wiring")> Cooper_Wiring = 26
    <LongName("ELK Products Inc."), ShortName("ELK Products")> ELK_Products = 27
    <LongName("IntelliCon"), ShortName("IntelliCon")> IntelliCon = 28
    <LongName("Leviton"), ShortName("Leviton")> Leviton = 29
    ''' <summary>
    ''' This is the only member that the two name functions may replace. With product type 4 and
    ''' product id 1 they return BravoBex's text, and with any other pair they return this entry's
    ''' own text.
    ''' </summary>
    <LongName("Express Controls LLC"), ShortName("Express Controls")> Express_Controls = 30
    <LongName("Scientia Technologies Inc."), ShortName("Scientia Tech")> Scientia_Technologies = 31
    <LongName("Universal Electronics Inc."), ShortName("UEI")> UEI = 32
    <LongName("Zykronix"), ShortName("Zykronix")> Zykronix = 33
    <LongName("A-1 Components"), ShortName("A-1 Components")> A1_Components = 34
    <LongName("Boca Devices"), ShortName("Boca Devices")> Boca_Devices = 35
    <LongName("Loudwater Technologies LLC"), ShortName("Loudwater Tech")> Loudwater_Technologies = 37
    <LongName("BuLogics"), ShortName("BuLogics")> BuLogics = 38
    <LongName("2B Electronics"), ShortName("2B Electronics")> _2B_Electronics = 40
    <LongName("Asia Heading"), ShortName("Asia Heading")> Asia_Heading = 41
    <LongName("3e Technologies"), ShortName("3e Technologies")> _3e_Technologies = 42
    <LongName("Atech"), ShortName("Atech")> Atech = 43
    <LongName("BeSafer"), ShortName("BeSafer")> BeSafer = 44
    <LongName("Broadband Energy Networks Inc."), ShortName("Broadband Energy")> Broadband_Energy = 45
    <LongName("Carrier"), ShortName("Carrier")> Carrier = 46
    <LongName("Color Kinetics Incorporated"), ShortName("Color Kinetics")> Color_Kinetics = 47
    <LongName("Cytech Technology Pre Ltd."), ShortName("Cytech Tech")> Cytech_Tech = 48
    <LongName("Destiny Networks"), ShortName("Destiny Networks")> Destiny_Networks = 49
    <LongName("Digital 5 Inc."), ShortName("Digital 5")> Digital_5 = 50
    <LongName("Electronic Solutions"), ShortName("Electronic Solutions")> Electronic_Solutions = 51
    <LongName("El-Gev Electronics LTD"), ShortName("El-Gev Electronics")> El_Gev_Electronics = 52
    ''' <summary>
    ''' Display text can hold characters such as '/' and '.', which no member name can, so the text
    ''' cannot be rebuilt from the member name. Embedit_A_S shows as "Embedit A/S", and Alarm_DotCom
    ''' further down shows as "Alarm.com".
    ''' </summary>
    <LongName("Embedit A/S"), ShortName("Embedit A/S")> Embedit_A_S = 53
    <LongName("Exceptional Innovations"), ShortName("Exceptional Innv")> Exceptional_Innovations = 54
    <LongName("Foard Systems"), ShortName("Foard Sys")> Foard_Systems = 55
    <LongName("Home Director"), ShortName("Home Director")> Home_Director = 56
    <LongName("Honeywell"), ShortName("Honeywell")> Honeywell = 57
    <LongName("Inlon Srl"), ShortName("Inlon Srl")> Inlon_Srl = 58
    ''' <summary>
    ''' Three entries carry Ingersoll Rand in their long name: this one (59), Ingersoll_Rand_Schlage
    ''' (108) and Ingersoll_Rand (287). Their short names "IR Security Safety", "IR Schlage" and
    ''' "Ingersoll Rand" all differ, and that difference is what lets a user tell the three codes
    ''' apart on screen.
    ''' </summary>
    <LongName("Ingersoll Rand Security & Safety"), ShortName("IR Security Safety")> IR_Security_and_Safety = 59
    <LongName("Lifestyle Networks"), ShortName("Lifestyle Nets")> Lifestyle_Networks = 60
    <LongName("Marmitek BV"), ShortName("Marmitek BV")> Marmitek_BV = 61
    <LongName("Martec Access Products"), ShortName("Martec Access")> Martec_Access = 62
    <LongName("Motorola"), ShortName("Motorola")> Motorola = 63
    <LongName("Novar Electrical Devices and Systems (EDS)"), ShortName("Novar EDS")> Novar_EDS = 64
    <LongName("OpenPeak Inc."), ShortName("OpenPeak Inc.")> OpenPeak = 65
    <LongName("Pragmatic Consulting Inc."), ShortName("Pragmatic Cons")> Pragmatic_Consulting = 66
    <LongName("Senmatic A/S"), ShortName("Senmatic A/S")> Senmatic_A_S = 67
    <LongName("Sequoia Technology LTD"), ShortName("Sequoia Tech")> Sequoia_Technology = 68
    <LongName("Sine Wireless"), ShortName("Sine Wireless")> Sine_Wireless = 69
    <LongName("Smart Products Inc."), ShortName("Smart Products")> Smart_Products = 70
    <LongName("Somfy"), ShortName("Somfy")> Somfy = 71
    <LongName("Telsey"), ShortName("Telsey")> Telsey = 72
    <LongName("Twisthink"), ShortName("Twisthink")> Twisthink = 73
    <LongName("Visualize"), ShortName("Visualize")> Visualize = 74
    <LongName("Watt Stopper"), ShortName("Watt Stopper")> Watt_Stopper = 75
    <LongName("Woodward Labs"), ShortName("Woodward Labs")> Woodward_Labs = 76
    <LongName("Xanboo"), ShortName("Xanboo")> Xanboo = 77
    <LongName("Zdata LLC."), ShortName("Zdata")> Zdata_LLC = 78
    <LongName("Z-Wave Technologia"), ShortName("Z-Wave Technologia")> Z_Wave_Technologia = 79
    <LongName("Homepro"), ShortName("Homepro")> Homepro = 80
    <LongName("Lagotek Corporation"), ShortName("Lagotek Corp")> Lagotek_Corp = 81
    ''' <summary>
    ''' Codes 82 to 84 and 86 to 88 have no member, and neither do 90 and 92 below, so the region
    ''' between 81 and 159 is sparse even though it is listed in order.
    ''' </summary>
    <LongName("Tridium"), ShortName("Tridium")> Tridium = 85
    <LongName("Horstmann Controls Limited"), ShortName("Horstmann Controls")> Horstmann_Controls = 89
    ''' <summary>
    ''' A short name is not always a piece of the long name: "HAI" does not occur in "Home Automated
    ''' Inc.". Neither text can be derived from the other, so both attributes must be filled in for
    ''' every member.
    ''' </summary>
    <LongName("Home Automated Inc."), ShortName("HAI")> HAI = 91
    <LongName("Pulse Technologies (Aspalis)"), ShortName("Pulse Tech")> Pulse_Technologies = 93
    <LongName("ViewSonic Corporation"), ShortName("ViewSonic")> ViewSonic = 94
    <LongName("Everspring"), ShortName("Everspring")> Everspring = 96
    <LongName("Jasco Products"), ShortName("Jasco")> Jasco_Products = 99
    <LongName("Reitz-Group.de"), ShortName("Reitz-Group.de")> Reitz_Group = 100
    <LongName("RS Scene Automation"), ShortName("RS Scene")> RS_Scene_Automation = 101
    <LongName("Tricklestar"), ShortName("Tricklestar")> TrickleStar = 102
    <LongName("CyberTAN Technology, Inc."), ShortName("CyberTAN")> CyberTAN_Technology_Inc = 103
    <LongName("Good Way Technology Co., Ltd."), ShortName("Good Way")> Good_Way_Technology_Co_Ltd = 104
    <LongName("Seluxit"), ShortName("Seluxit")> Seluxit = 105
    ''' <summary>
    ''' TrickleStar (102) and this entry (107) both show text starting with "Tricklestar". Their
    ''' short names differ only by the added " (ECL)", so keep a distinguishing suffix if either
    ''' name is edited.
    ''' </summary>
    <LongName("Tricklestar Ltd. (Empower Controls Ltd.)"), ShortName("Tricklestar (ECL)")> Tricklestar_Ltd = 107
    <LongName("Ingersoll Rand Schlage"), ShortName("IR Schlage")> Ingersoll_Rand_Schlage = 108
    <LongName("Erone"), ShortName("Erone")> Erone = 111
    <LongName("Homemanageables, Inc."), ShortName("Homemanageables")> Homemanageables_Inc = 112
    <LongName("LS Control"), ShortName("LS Control")> LS_Control = 113
    <LongName("INNOVUS"), ShortName("INNOVUS")> INNOVUS = 119
    <LongName("Cooper Lighting"), ShortName("Cooper")> Cooper_Lighting = 121
    <LongName("Merten"), ShortName("Merten")> Merten = 122
    <LongName("Monster Cable"), ShortName("Monster Cable")> Monster_Cable = 126
    <LongName("Logitech"), ShortName("Logitech")> Logitech = 127
    <LongName("Vero Duco"), ShortName("Vero Duco")> Vero_Duco = 128
    <LongName("SIEGENIA-AUBI KG"), ShortName("SIEGENIA-AUBI")> SIEGENIA_AUBI_KG = 129
    <LongName("MTC Maintronic Germany"), ShortName("MTC Maintronic")> MTC_Maintronic = 131
    <LongName("FortrezZ LLC"), ShortName("FortrezZ")> FortrezZ = 132
    <LongName("Fakro"), ShortName("Fakro")> Fakro = 133
    <LongName("Aeon Labs"), ShortName("Aeon Labs")> Aeon_Labs = 134
    <LongName("Eka Systems"), ShortName("Eka Systems")> Eka_Systems = 135
    <LongName("Team Precision PCL"), ShortName("Team PCL")> Team_Precision_PCL = 137
    <LongName("BeNext"), ShortName("BeNext")> BeNext = 138
    <LongName("Trane Corporation"), ShortName("Trane Corp")> Trane_Corp = 139
    <LongName("Vera Control, Ltd."), ShortName("Vera")> Vera = 140
    <LongName("Raritan"), ShortName("Raritan")> Raritan = 142
    <LongName("MB Turn Key Design"), ShortName("MB Design")> MB_Turnkey_Design = 143
    ''' <summary>
    ''' NameShort and NameLong return the display text, not the member name, so the two may differ.
    ''' Here the member shows "Kwikset", and below Linear_Corp shows "Nortek" and Elexa shows
    ''' "Dome". Renaming a member breaks code that refers to it by name but does not change the text
    ''' shown.
    ''' </summary>
    <LongName("Kwikset"), ShortName("Kwikset")> Spectrum_Brands = 144
    <LongName("Kamstrup A/S"), ShortName("Kamstrup")> Kamstrup_AS = 145
    <LongName("San Shih Electrical Enterprise Co., Ltd."), ShortName("San Shih")> San_Shih_Electrical_Enterprise_Co_Ltd = 147
    <LongName("Alarm.com"), ShortName("Alarm.com")> Alarm_DotCom = 148
    <LongName("Qees"), ShortName("Qees")> Qees = 149
    <LongName("NorthQ"), ShortName("NorthQ")> NorthQ = 150
    <LongName("Wintop"), ShortName("Wintop")> Wintop = 151
    <LongName("Radio Thermostat Company of America (RTC)"), ShortName("RTC")> Radio_Thermostat_Company_of_America = 152
    <LongName("GreenWave Reality Inc."), ShortName("GreenWave")> GreenWave_Reality = 153
    <LongName("Home Automation Europe"), ShortName("Home Auto. Euro")> Home_Automation_Europe = 154
    <LongName("2GIG Technologies"), ShortName("2GIG")> _2Gig_Technologies = 155
    <LongName("Cameo Communications Inc."), ShortName("Cameo")> Cameo_Communications_Inc = 156
    <LongName("Coventive Technologies, Inc."), ShortName("Coventive")> Coventive_Tech = 157
    ''' <summary>
    ''' 159 is the largest code below 256, and the entry after it jumps to 258.
    ''' </summary>
    <LongName("Exigent Sensors"), ShortName("Exigent")> Exigent_Sensors = 159
    ''' <summary>
    ''' From here on codes no longer fit in one byte, because 258 needs at least nine bits. A code
    ''' kept as a Byte could never reach this or any later entry, while the enum's Integer holds
    ''' every code listed.
    ''' </summary>
    <LongName("SMK Manufacturing Inc."), ShortName("SMK Mfg")> SMK_Manufacturing_Inc = 258
    <LongName("Diehl AKO"), ShortName("Diehl")> Diehl_AKO = 259
    <LongName("D-Link Corporation"), ShortName("D-Link")> D_Link = 264
    <LongName("Vision Security"), ShortName("Vision Sec")> Vision_Security = 265
    <LongName("VDA"), ShortName("VDA")> VDA = 266
    <LongName("There Corporation"), ShortName("There")> There_Corporation = 268
    <LongName("Poly-Control"), ShortName("Poly-Control")> Poly_control = 270
    <LongName("Fibaro System"), ShortName("Fibaro")> Fibaro = 271
    <LongName("Frostdale Co., Ltd."), ShortName("Frostdale")> Frostdale = 272
    <LongName("Airline Mechanical Co., Ltd."), ShortName("Airline Mechanical")> Airline_Mechanical_Co_Ltd = 273
    <LongName("MITSUMI"), ShortName("MITSUMI")> MITSUMI = 274
    <LongName("Evolve"), ShortName("Evolve")> Evolve = 275
    <LongName("Kichler"), ShortName("Kichler")> Kichler = 276
    <LongName("Z-Wave.Me"), ShortName("Z-Wave.Me")> Z_Wave_Me = 277
    <LongName("Chromagic Technologies Corporation"), ShortName("Chromagic")> Chromagic_Technologies_Corporation = 278
    <LongName("Abilia"), ShortName("Abilia")> Abilia = 279
    <LongName("TKB Home"), ShortName("TKB Home")> TKB_Home = 280
    <LongName("Omnima Limited"), ShortName("Omnima")> Omnima_Limited = 281
    <LongName("Wenzhou MTLC Electric Appliances Co., Ltd."), ShortName("Wenzhou MTLC")> Wenzhou_MTLC_Electric_Appliances_Co_Ltd = 282
    <LongName("Connected Object"), ShortName("Connected Obj")> Connected_Object = 283
    <LongName("TKH Group / Eminent"), ShortName("TKH Group")> TKH_Group__Eminent = 284
    <LongName("Foxconn"), ShortName("Foxconn")> Foxconn = 285
    <LongName("Secure Wireless"), ShortName("Secure Wireless")> Secure_Wireless = 286
    <LongName("Ingersoll Rand"), ShortName("Ingersoll Rand")> Ingersoll_Rand = 287
    <LongName("Zonoff"), ShortName("Zonoff")> Zonoff = 288
    <LongName("Napco Security Technologies, Inc."), ShortName("Napco")> Napco_Security_Technologies_Inc = 289
    <LongName("MSK - Miyakawa Seisakusho"), ShortName("MSK")> MSK_Miyakawa_Seisakusho = 290
    <LongName("IWATSU"), ShortName("IWATSU")> IWATSU = 291
    <LongName("Motion Control Systems"), ShortName("Motion Control")> Motion_Control_Systems = 293
    <LongName("Alertme"), ShortName("Alertme")> Alertme = 294
    <LongName("DMP (Digital Monitoring Products)"), ShortName("DMP")> DMP_Digital_Mon_Prod = 295
    ''' <summary>
    ''' Short names have no length cap. This is the longest, the full 21-character "Prodrive
    ''' Technologies", identical to the long name, so anything that lays out short names in a fixed
    ''' width needs room for at least 21 characters.
    ''' </summary>
    <LongName("Prodrive Technologies"), ShortName("Prodrive Technologies")> Prodrive_Technologies = 296
    <LongName("Assa Abloy"), ShortName("Assa Abloy")> ASSA_ABLOY = 297
    <LongName("SANAV"), ShortName("SANAV")> SANAV = 300
    <LongName("Wilshine Holding Co., Ltd"), ShortName("Wilshine Holding")> Wilshine = 301
    ''' <summary>
    ''' ChrW(&amp;HA0) is U+00A0, a no-break space, so "NWD" and the word after it stay on one line
    ''' when the name wraps. A text comparison against the same name typed with an ordinary space
    ''' will not match.
    ''' </summary>
    <LongName("Wuhan NWD" & ChrW(&HA0) & "Technology Co., Ltd."), ShortName("Wuhan NWD" & ChrW(&HA0) & "Tech")> Wuhan_NWD_Technology_Co_Ltd = 302
    <LongName("Quby"), ShortName("Quby")> Quby = 304
    <LongName("Zipato"), ShortName("Zipato")> Zipato = 305
    <LongName("DynaQuip Controls"), ShortName("DynaQuip Controls")> DynaQuip_Controls = 306
    <LongName("Netgear"), ShortName("Netgear")> Netgear = 307
    <LongName("ZyXEL"), ShortName("ZyXEL")> ZyXEL = 309
    <LongName("Systech Corporation"), ShortName("Systech Corp")> Systech_Corporation = 310
    <LongName("FollowGood Technology Company Ltd."), ShortName("FollowGood Tech")> FollowGood_Technology_Company_Ltd = 311
    <LongName("BRK Brands, Inc."), ShortName("BRK Brands")> BRK_Brands = 312
    <LongName("Saeco"), ShortName("Saeco")> Saeco = 313
    <LongName("Living Style Enterprises, Ltd."), ShortName("Living Style")> Living_Style_Enterprises_Ltd = 314
    <LongName("Philio Technology Corp"), ShortName("Philio")> Philio_Technology_Corp = 316
    <LongName("Holtec Electronics BV"), ShortName("Holtec")> Holtec_Electronics_BV = 318
    <LongName("Defacontrols BV"), ShortName("Defacontrols")> Defacontrols_BV = 319
    <LongName("Computime"), ShortName("Computime")> Computime = 320
    <LongName("Innoband Technologies, Inc"), ShortName("Innoband Tech")> Innoband_Technologies_Inc = 321
    ''' <summary>
    ''' The single quotes are inside a string literal, so VB treats them as text and not as the
    ''' start of a comment, and the long name keeps them exactly as written.
    ''' </summary>
    <LongName("Applied Micro Electronics 'AME' BV"), ShortName("Applied Micro")> Applied_Micro_Elec = 324
    <LongName("Axesstel Inc"), ShortName("Axesstel")> Axesstel = 326
    <LongName("R-import Ltd."), ShortName("R-import")> R_import = 327
    <LongName("EUROtronics"), ShortName("EUROtronics")> EUROtronics = 328
    <LongName("wiDom"), ShortName("wiDom")> wiDom = 329
    <LongName("Ecolink"), ShortName("Ecolink")> Ecolink = 330
    <LongName("BFT S.p.A."), ShortName("BFT")> BFT = 331
    <LongName("OnSite Pro"), ShortName("OnSite Pro")> OnSite_Pro = 332
    <LongName("Enblink Co. Ltd"), ShortName("Enblink")> Enblink = 333
    <LongName("Check-It Solutions Inc."), ShortName("Check-It Solutions")> CheckIt = 334
    <LongName("Nortek Corp"), ShortName("Nortek")> Linear_Corp = 335
    <LongName("Physical Graph Corporation"), ShortName("Physical Graph")> Physical_Graph_Corporation = 336
    <LongName("Sercomm Corp"), ShortName("Sercomm")> Sercomm_Corp = 337
    <LongName("UFairy G.R. Tech"), ShortName("UFairy Tech")> UFairy_G_R_Tech = 338
    <LongName("Revolv Inc"), ShortName("Revolv")> Revolv_Inc = 339
    <LongName("Popp and Co."), ShortName("Popp and Co.")> Popp_and_Co = 340
    <LongName("Avadesign Technology Co., Ltd."), ShortName("Avadesign Tech")> Avadesign_Tech = 341
    <LongName("Vivint"), ShortName("Vivint")> Vivint = 342
    <LongName("EcoNet Controls"), ShortName("EcoNet Controls")> EcoNet_Controls = 343
    ''' <summary>
    ''' At 50 characters this is the longest long name in the enum, against 14 for its short name
    ''' "GuangZhou Tech". Its capital Z also differs from "Guangzhou Ruixiang" at 365, so a
    ''' case-sensitive comparison of the two spellings fails.
    ''' </summary>
    <LongName("GuangZhou Zeewave Information Technology Co., Ltd."), ShortName("GuangZhou Tech")> GuangZhou_Zeewave_Information_Technology_Co_Ltd = 344
    <LongName("Goap"), ShortName("Goap")> Goap = 345
    <LongName("Jin Tao Bao"), ShortName("Jin Tao Bao")> Jin_Tao_Bao = 346
    <LongName("LG Electronics"), ShortName("LG Electronics")> LG_Electronics = 347
    <LongName("Willis Electric Co., Ltd."), ShortName("Willis Electric")> Willis_Electric_Co_Ltd = 349
    <LongName("Locstar Technology Co., Ltd"), ShortName("Locstar")> Locstar_Technology_Co_Ltd = 350
    <LongName("MCO Home Technology Co., Ltd"), ShortName("MCO Home")> MCO_Home_Technology_Co_Ltd = 351
    <LongName("Promixis, LLC"), ShortName("Promixis")> Promixis = 353
    <LongName("HomeScenario"), ShortName("HomeScenario")> HomeScenario = 354
    <LongName("Queenlock Ind. Co., Ltd."), ShortName("Queenlock")> Queenlock = 355
    <LongName("ID-RF"), ShortName("ID-RF")> ID_RF = 357
    <LongName("CBCC Sarl"), ShortName("CBCC Sarl")> CBCC_Sarl = 358
    <LongName("SecureNet Technologies"), ShortName("SecureNet")> SecureNet_Tech = 359
    <LongName("STRATTEC Security Corporation"), ShortName("STRATTEC Security")> STRATTEC_Security = 360
    ''' <summary>
    ''' The "ö" must survive the source file's encoding. Saving the file in a code page that lacks
    ''' it changes both names.
    ''' </summary>
    <LongName("Bönig und Kallenbach oHG"), ShortName("Bönig-Kallenbach")> Bonig_Kallenbach = 361
    <LongName("Fantem"), ShortName("Fantem")> Fantem = 362
    <LongName("Echostar"), ShortName("Echostar")> Echostar = 363
    <LongName("Advanced Optronic Devices Co., Ltd"), ShortName("Advanced Optronic")> Advanced_Optronic_Devices = 364
    ''' <summary>
    ''' The &amp; is ordinary text inside this string literal and is stored as typed; only in the
    ''' XML doc comments of this file must it be written as &amp;amp;.
    ''' </summary>
    <LongName("Guangzhou Ruixiang M&E Co., Ltd"), ShortName("Guangzhou Ruixiang")> Guangzhou_Ruixiang = 365
    <LongName("Nanjing Easthouse Electrical Co., Ltd."), ShortName("Nanjing Easthouse")> Nanjing_Easthouse_Electrical = 366
    <LongName("Zhejiang Jiuxing Electric Co Ltd"), ShortName("Zhejiang Jiuxing")> Zhejiang_Jiuxing_Electric = 367
    <LongName("Powerhouse Dynamics"), ShortName("Powerhouse Dynamics")> Powerhouse_Dynamics = 368
    <LongName("WeBeHome AB"), ShortName("WeBeHome AB")> WeBeHome_AB = 369
    <LongName("PassivSystems Limited"), ShortName("PassivSystems")> PassivSystems_Limited = 370
    <LongName("Leak Intelligence, LLC"), ShortName("Leak Intel.")> Leak_Intelligence = 371
    <LongName("Kopera Development Inc."), ShortName("Kopera")> Kopera_Development = 372
    <LongName("Telldus Technologies AB"), ShortName("Telldus")> Telldus_Tech = 374
    <LongName("Nexia Home Intelligence"), ShortName("Nexia Home")> Nexia_Home = 376
    <LongName("ConnectHome"), ShortName("ConnectHome")> ConnectHome = 377
    <LongName("Liveguard Ltd."), ShortName("Liveguard")> Liveguard = 378
    <LongName("EbV Elektronikbau-und Vertriebs GmbH"), ShortName("EbV Elektronikbau")> EbV = 380
    <LongName("DRACOR Inc."), ShortName("DRACOR")> DRACOR = 381
    <LongName("Telular"), ShortName("Telular")> Telular = 382
    <LongName("Wink Inc."), ShortName("Wink")> Wink_Inc = 383
    <LongName("Huapin Information Technology Co., Ltd"), ShortName("Huapin I.T.")> Huapin_Information_Technology = 384
    <LongName("Holion Electronic Engineering Co., Ltd"), ShortName("Holion E.E.")> Holion_Electronic_Engineering = 385
    <LongName("Securifi Ltd."), ShortName("Securifi")> Securifi = 386
    <LongName("Universe Future"), ShortName("Universe Future")> Universe_Future = 387
    <LongName("Dragon Tech Industrial, Ltd."), ShortName("Dragon Tech")> Dragon_Tech = 388
    <LongName("Ningbo Sentek Electronics Co., Ltd"), ShortName("Ningbo Sentek")> Ningbo_Sentek = 389
    <LongName("Team Digital Limited"), ShortName("Team Digital")> Team_Digital = 390
    <LongName("Vipa-Star"), ShortName("Vipa-Star")> Vipa_Star = 392
    <LongName("Globalchina-Tech"), ShortName("Globalchina")> Globalchina_Tech = 394
    <LongName("Grib"), ShortName("Grib")> Grib = 395
    <LongName("Dawon DNS"), ShortName("Dawon DNS")> Dawon_DNS = 396
    <LongName("Flextronics"), ShortName("Flextronics")> Flextronics = 397
    <LongName("Climax Technology, Ltd."), ShortName("Climax Tech")> Climax = 398
    <LongName("Focal Point Limited"), ShortName("Focal Point")> Focal_Point = 399
    <LongName("Building 36 Technologies"), ShortName("Building 36")> Building_36 = 400
    <LongName("Swann Communications Pty Ltd"), ShortName("Swann Communications")> Swann_Comm = 401
    <LongName("Wireless Maingate Nordic AB"), ShortName("Wireless Maingate")> Wireless_Maingate = 409
    ''' <summary>
    ''' Codes 402 to 408 are missing from this ordered run. 408 belongs to Venstar further down,
    ''' while 402 to 407 have no member at all.
    ''' </summary>
    <LongName("Sensative"), ShortName("Sensative")> Sensative = 410
    <LongName("Monoprice, Inc."), ShortName("Monoprice")> Monoprice = 514
    <LongName("Cisco Systems, Inc."), ShortName("Cisco")> Cisco = 518
    ''' <summary>
    ''' STRATTEC_Security at 360 shows "STRATTEC Security". This entry's "Strattec" differs from it
    ''' only in case and in the missing word, so the codes 360 and 535 are the reliable way to keep
    ''' the two apart.
    ''' </summary>
    <LongName("Strattec Advanced Logic, LLC"), ShortName("Strattec")> Strattec = 535
    <LongName("SafeTech Products"), ShortName("SafeTech")> SafeTech = 572
    ''' <summary>
    ''' Both names begin with a lowercase letter, as does wiDom (329). A case-sensitive ordinal sort
    ''' of the display text therefore puts them after every name that begins with a digit or an
    ''' uppercase ASCII letter.
    ''' </summary>
    <LongName("casenio AG"), ShortName("casenio AG")> casenioAG = 579
    <LongName("Hauppauge Digital Europe"), ShortName("Hauppauge")> Hauppauge = 604
    ''' <summary>
    ''' Zooz (634) closes the part of the list that rises in code order. Later entries fall inside
    ''' that part: Neo_Electronics at 600 lies between casenio AG (579) and Hauppauge (604), and
    ''' Heiman at 608 lies between Hauppauge and Zooz.
    ''' </summary>
    <LongName("Zooz"), ShortName("Zooz")> Zooz = 634
    ''' <summary>
    ''' From here on the entries are out of numeric order, for example Domitech = 526 comes after
    ''' Remotec = 21076. The value, not the position, is the code, so a new maker may be added
    ''' anywhere. Check first that its code is not already used elsewhere in the list.
    ''' </summary>
    <LongName("Remotec"), ShortName("Remotec")> Remotec = 21076
    ''' <summary>
    ''' Remotec's 21076 just above is the largest maker code in the enum. Every other maker code is
    ''' at most 881 (Aeotec), so only Not_Defined lies higher.
    ''' </summary>
    <LongName("Domitech"), ShortName("Domitech")> Domitech = 526
    <LongName("Dome"), ShortName("Dome")> Elexa = 543
    <LongName("Neo Electronics"), ShortName("Neo Electronics")> Neo_Electronics = 600
    ''' <summary>
    ''' 408 sits just below Wireless_Maingate (409) in the ordered part above, so reading that part
    ''' alone would make 408 look free. Search the whole enum before giving a new member a code.
    ''' </summary>
    <LongName("Venstar"), ShortName("Venstar")> Venstar = 408
    <LongName("Hank Electronics"), ShortName("Hank")> Hank = 520
    <LongName("Z-Wave Alliance"), ShortName("ZWAlliance")> ZwaveAlliance = 797
    <LongName("Heiman"), ShortName("Heiman")> Heiman = 608
    <LongName("August"), ShortName("August")> August = 831
    ''' <summary>
    ''' Aeon_Labs at 134 is a separate member with its own text, so a device reporting 134 shows
    ''' "Aeon Labs" and one reporting 881 shows "Aeotec"; neither code is mapped to the other.
    ''' </summary>
    <LongName("Aeotec Limited"), ShortName("Aeotec")> Aeotec = 881
    <LongName("Stelpro"), ShortName("Stelpro")> Stelpro = 569
    <LongName("ZLink"), ShortName("ZLink")> ZLink = 789
    <LongName("Ring"), ShortName("Ring")> Ring = 838
    <LongName("HAB Home Intelligence"), ShortName("HAB Home")> HAB_Home_Intelligence = 647

    ''' <summary>
    ''' Not_Defined is 65535, the largest UInt16 value and above every other code listed here, so it
    ''' never collides with a maker in this enum.
    ''' </summary>
    <LongName("(Not Defined)"), ShortName("(No Name)")> Not_Defined = 65535
  End Enum
  ''' <summary>
  ''' Returns the short display name for Company. prod_type and prod_id only matter for the single
  ''' remap below; with their defaults of 0 the result is always Company.ShortName. Company is ByRef
  ''' but is never assigned, so the caller's value is left unchanged.
  ''' </summary>
  Public Shared Function NameShort(ByRef Company As MFG, Optional ByVal prod_type As UInt16 = 0, Optional ByVal prod_id As UInt16 = 0) As String
    ' A device reporting maker Express_Controls (30) with product type 4 and product id 1 is named
    ' as BravoBex (12) instead. All three tests must hold. NameLong repeats this exact test, so
    ' change both together, or the short and long names will point at different makers.
    If Company = MFG.Express_Controls And prod_type = 4 And prod_id = 1 Then
      ' Only the returned text is swapped: Company still holds Express_Controls after the call.
      ' VB's And evaluates all three comparisons instead of stopping at the first false one, but
      ' none has side effects, so the outcome is the same as with AndAlso.
      Return MFG.BravoBex.ShortName
    Else
      ' Every other maker reaches this branch, as does Express_Controls with any other pair, for
      ' instance type 4 and id 2, which gives "Express Controls". For Not_Defined this text is
      ' "(No Name)", while NameLong gives "(Not Defined)", so the two functions never return the
      ' same string for that marker.
      Return Company.ShortName
    End If
  End Function

  ''' <summary>
  ''' Long-name counterpart of NameShort, with the same parameters, defaults and remap.
  ''' </summary>
  Public Shared Function NameLong(ByRef Company As MFG, Optional ByVal prod_type As UInt16 = 0, Optional ByVal prod_id As UInt16 = 0) As String
    ' Must stay identical to the test in NameShort. For example, Express_Controls with prod_type =
    ' 4 and prod_id = 1 gives "BravoBex Technologies LLC", while any other type and id gives
    ' "Express Controls LLC".
    If Company = MFG.Express_Controls And prod_type = 4 And prod_id = 1 Then
      ' This branch is reached only when all three values match. For every other maker, prod_type
      ' and prod_id have no effect on the result, so callers without product details can leave
      ' both at their default of 0.
      Return MFG.BravoBex.LongName
    Else
      ' For a value matching a member, this is that member's long text. For example, Alarm_DotCom
      ' (148) gives "Alarm.com" and Zooz (634) gives "Zooz", the same strings NameShort returns,
      ' because both attributes hold the same text.
      Return Company.LongName
    End If
  End Function
End Class

' Holds the constants and process-wide state that the rest of the program reads and writes:
' solar-geometry constants, station location and settings, and large arrays of per-minute, hourly,
' daily and monthly values. Because these are Module members, every one is shared, so one routine
' can fill an array such as Gh and a later routine can read it without any parameter passing. A
' reader sees whatever the last writer left, so other code must fill these arrays before it reads
' them. Hourly arrays are indexed (day, hour), per-minute arrays (day, minute) and monthly arrays
' by 0 to 12. Option Strict Off allows the Object member and narrowing assignments, resolved by
' late binding at run time.
Option Strict Off
Option Explicit On 

Module globaldefinitions


    '############################################################

    'Variablen und Konstanten für das Projekt METEONORM_DLL
    'Konstanten
    Public Const RDPERDAY As Double = 0.017202424
    ''' <summary>
    ''' Dividing TWOPI by 365.25 gives 0.0172024, the value of RDPERDAY above, so multiplying a day
    ''' number by RDPERDAY yields an angle in radians that advances one full turn per 365.25 days.
    ''' </summary>
    Public Const TWOPI As Double = 6.283185307179586
    Public Const SK As Integer = 1366
    ''' <summary>
    ''' RDTODG is 180/π and DGTORD is π/180, so they convert in opposite directions; for example,
    ''' 1.5707963 rad times RDTODG gives 90 degrees.
    ''' </summary>
    Public Const RDTODG As Double = 57.29577951
    Public Const DGTORD As Double = 0.01745329

    ''' <summary>
    ''' Only datadir starts as an empty string; outputdir, horiname and CMTabName start as Nothing.
    ''' A VB "=" comparison with "" treats both alike, but calling .Length on a Nothing string
    ''' throws.
    ''' </summary>
    Public datadir As String = ""
    Public outputdir As String
    Public horiname As String
    Public CMTabName As String
    'Konstante Passwort für Zugriff auf MDB-File
    Public Const mdbpw As String = "MDB_PASSWORD_PLACEHOLDER"
    '
    Public Const nPar As Short = 38

    Public LoginSucceeded As Boolean 'MDB-Verbundaufbau erlaubt

    Public password As String ' Passwort für devlogin.mdb
    'Konstante Namen der Monate Formatierung bei Intensitäten in Literatur ergeben sich die unterschedliche werte
    Public monname() As String = New String(13) {}
    Public monname1() As String = New String(12) {}
    Public monname2() As String = New String(12) {}
    'Breitengrad,Exposition, Höhe und Horizont bei wandernden Stationen
    Public latitude, latrad, longitude, lonrad, altitude As Single
    Public Param() As Short = New Short(12) {}
    Public hh7(8) As Single
    Public gh_extr As Short = 0
    Public Ta_extr As Short = 0
    Public AnzSAu(365) As Integer
    ''' <summary>
    ''' SAU has 31 rows by 366 days; AnzSAu, with one entry per day 0 to 365, matches its second
    ''' dimension.
    ''' </summary>
    Public SAU(30, 365) As Single 'Array für Tagesablaufdaten
    Public LaKoX, LaKoY, Equinox As Single 'Variablen zur langzeitkorrektur
    Public sinhs, d, ws, am, CosPhiSinDec, sinPhicosDec, cosHs, Azs, Zs, sunpart As Single
    ''' <summary>
    ''' The seven NStat flags start at 99 instead of the Short default of 0, so code can tell a flag
    ''' that has never been assigned from one that was set to 0.
    ''' </summary>
    Public NStatGhFlag As Short = 99
    Public NStatTaFlag As Short = 99
    Public NStatTdFlag As Short = 99
    Public NStatFFFlag As Short = 99
    Public NStatRRFlag As Short = 99
    Public NStatSDFlag As Short = 99
    Public NStatRDFlag As Short = 99
    Public NearestStationTa(5) As String
    Public NearestStationGh(5) As String
    ''' <summary>
    ''' tnr has 14 rows of two columns, indexes (0..13, 0..1).
    ''' </summary>
    Public tnr(13, 1) As Short
    Public sy(13) As Short
    ''' <summary>
    ''' The per-minute arrays hold 366 days by 1440 minutes as Short. Each takes 366 × 1440 × 2 =
    ''' 1,054,080 bytes, so the five together hold about 5.3 MB for the life of the process.
    ''' </summary>
    Public ghmi(365, 1439) As Short
    Public dhmi(365, 1439) As Short
    Public gkmi(365, 1439) As Short
    Public dkmi(365, 1439) As Short
    Public bemi(365, 1439) As Short
    ''' <summary>
    ''' Hourly arrays are (day, hour) with days 0 to 365 and hours 0 to 23, that is 366 × 24 = 8784
    ''' Single values or 35,136 bytes each. A leap year's 366 days fit without resizing.
    ''' </summary>
    Public Gh(365, 23) As Single 'Zugeordnete Stundenwerte– horizontale Globalstrahlung
    Public dh(365, 23) As Single ' horizontale Diffusstrahlung
    Public Bm(365, 23) As Single ' direkte Normalstrahlung
    Public BMh(365, 23) As Single ' direkte horizontale Strahlung
    Public Gkh(365, 23) As Single ' Globalstrahlung in Kollektorausrichtung
    Public Dkh(365, 23) As Single ' Diffusstrahlung in Kollektorausrichtung
    Public Gcs(365, 23) As Single ' horizontale Globalstrahlung bei klarem Himmel
    ''' <summary>
    ''' AzHor and HHor are paired by index and hold 361 entries, 0 to 360 inclusive.
    ''' </summary>
    Public AzHor(360) As Single ' Azimut des Horizonts
    Public HHor(360) As Single ' Höhenwinkel des Horizonts
    Public bkz(365, 23) As Single ' Gesamtbewölkung

    'Komponenten (Zeit-)Faktor und Index
    Public dpm As Short
    Public dofm, dofy, hi, month As Short
    Public sindec, cosdec, hs, sinphi, cosphi, tanphi, airmass, hso As Single
    Public cosflneig, sinflneig, flazi, rdiso, rriso, rdiso0, ts, RrIso0 As Single
    Public man_tab_index As Short
    'Felder II
    Public ta(365, 23) As Single ' Lufttemperatur in Celsius
    Public ghmp(365, 23) As Single ' korrigierte horizontale Globalstrahlung
    Public gdif(365, 23) As Single ' horizontale Diffusstrahlung aus den Modellen
    Public td(365, 23) As Single ' Taupunkt
    Public bew(365, 23) As Single ' Wolkenbedeckung (1/10)
    Public ghhori(365, 23) As Single
    Public ff(365, 23) As Single ' Windgeschwindigkeit
    Public dpmm(12) As Single
    Public dpmx(12) As Single
    Public dpmi(12) As Single
    Public dpmmx(12) As Single
    Public dpmmi(12) As Single
    Public mx(365, 23) As Single ' Mischungsverhältnisse
    Public rh(365, 23) As Single ' Relative Feuchte (0..100 Prozent)
    Public prs(365, 23) As Single ' Luftdruck in hPa
    Public tatf(365, 23) As Single ' Lufttemperatur in Kelvin
    Public drr(365, 23) As Single ' Windsektor
    Public ppt(365, 23) As Single ' Niederschlag in mm/h
    Public dd(365, 23) As Single ' Windrichtung
    Public tsurf(365, 23) As Single ' Temperatur der Erdoberfläche in Kelvin

    Public rbil(365, 23) As Single
    Public iru(365, 23) As Single
    Public ird(365, 23) As Single
    Public irv(365, 23) As Single
    Public sd(365, 23) As Single
    Public ghlum(365, 23) As Single
    Public dhlum(365, 23) As Single
    Public ehx(365, 23) As Single
    Public evx(365, 23) As Single
    Public wet(365, 23) As Short
    Public FFN(365, 23) As Single
    Public FFE(365, 23) As Single
    Public FFaWh(365, 23) As Single
    Public FFaNh(365, 23) As Single
    Public FFaEh(365, 23) As Single
    Public FFaSh(365, 23) As Single
    Public gn(365, 23) As Single
    Public Guva(365, 23) As Single
    Public gcuva(365, 23) As Single
    Public dcuva(365, 23) As Single
    Public gcuvb(365, 23) As Single
    Public dcuvb(365, 23) As Single
    Public gcuve(365, 23) As Single
    Public dcuve(365, 23) As Single
    Public guvi(365, 23) As Single
    Public duvi(365, 23) As Single
    Public guvb(365, 23) As Single
    Public guve(365, 23) As Single
    Public duva(365, 23) As Single
    Public duvb(365, 23) As Single
    Public duve(365, 23) As Single
    Public sdhor(365, 23) As Single
    Public ghpar(365, 23) As Single
    Public nnop(365, 23) As Single
    ''' <summary>
    ''' GkHel adds a leading dimension of 5 (0 to 4) in front of the usual (day, hour) layout, while
    ''' DkHel and BnHel keep two dimensions.
    ''' </summary>
    Public GkHel(4, 365, 23) As Single
    Public DkHel(365, 23) As Single
    Public BnHel(365, 23) As Single
    ''' <summary>
    ''' gkheld is declared As Object, so each element is Nothing until it is assigned. Numeric
    ''' values stored there are boxed and read back through late binding, which Option Strict Off
    ''' permits.
    ''' </summary>
    Public gkheld(4, 365) As Object

    ''' <summary>
    ''' Daily arrays hold one value per day index 0 to 365, matching the first dimension of the
    ''' hourly arrays.
    ''' </summary>
    Public ghdm(365) As Single
    Public gkday(365) As Single
    Public taday(365) As Single
    Public GHmaxDy(365) As Single
    Public ghexdy(365) As Single
    Public tat(365) As Single
    Public dhday(365) As Single
    Public bmday(365) As Single
    Public tamaxday(365) As Single
    Public taminday(365) As Single
    Public ktdy(365) As Single
    Public beamdy(365) As Single
    Public irudy(365) As Single
    Public irddy(365) As Single
    Public irvdy(365) As Single
    Public rbildy(365) As Single
    Public tl_daily(365) As Single
    Public rr_dy(365) As Single
    Public rhody(365) As Single
    Public rhouva(365) As Single
    Public aot_daily(365) As Single
    Public gcuvad(365) As Single
    Public dcuvad(365) As Single
    Public gcuvbd(365) As Single
    Public dcuvbd(365) As Single
    Public gcuved(365) As Single
    Public dcuved(365) As Single
    Public guvad(365) As Single
    Public duvad(365) As Single
    Public guvbd(365) As Single
    Public duvbd(365) As Single
    Public guved(365) As Single
    Public duved(365) As Single
    Public Guvid(365) As Single
    Public Duvid(365) As Single

    'Studieninventar-Konstanten
    Public InstallTime As Single
    ''' <summary>
    ''' TimeCode, endtime, securitynumber, MiniTime, InstCode, cdnr and xnr are Long (64-bit in
    ''' VB.NET), while InstallTime, firstdatum, LastTime and cdnr2 are Single. Assigning between the
    ''' two groups goes through an implicit conversion under Option Strict Off.
    ''' </summary>
    Public TimeCode As Long
    Public daysleft As Short
    Public endtime As Long
    Public firstdatum As Single
    Public securitynumber As Long 'Sicherung Zahl
    Public MiniTime As Long 'IniTime
    Public LastTime As Single 'LastTime
    Public cdnr2 As Single
    Public dummyfill As Single 'Dummy für Studienvariablen
    Public InstCode As Long
    Public cdnr As Long 'Meteonorm-Kontrollnummer
    Public xnr As Long 'Meteonorm-Hardcode

    Public useranz As Short


    Public Prn_Strahlungsregion As String
    Public Grossregion, GrossregionProv, STyp, STypProv, WorldPart, MapFlag, Language, Formattyp, MNReg, RandomSeed As Short 'Grossregionsnummer Klimatypnummer, Stationstyp
    Public azmin1, azmin2 As Single
    Public SName, SnameProvMap, SKuerzel, SlatProvMap As String 'Stationsname, Sationskuerzel
    Public lokal, lokalProv, KatI, yearx, HorPt, timesys, SIF, phpp_type, phpp_runs As Short
    Public StraMonIndex As Short
    Public StrahlIndex As Short
    Public WindIndex, chkKopfzeilen, StraInvIndex As Short 'windindex hinzugefügt
    Public TempInvIndex, TempIndex, TrennIndex, DruckIndex As Short
    Public SMANr, DRYNr As Short
    Public StrahlEinh, StraMonEinh, Trennz, DruckEinh, WindEinh, TempEinh As String
    Public IZZone, IZzoneProv, IZRS, Timeshift, TimeOffSet As Single
    Public IZRM, IZRMProv, gkmin, dkmin As Short
    Public tij10, tij12, tij14, tij18 As Single
    ''' <summary>
    ''' The DJ/JC arrays are Integer with 13 entries (0 to 12), whereas the DJh/JCh arrays below are
    ''' Long.
    ''' </summary>
    Public DJ10(12) As Integer 'Tagesjahr-Jahrestag für 10 Uhr
    Public JC10(12) As Integer 'Tagesjahr-Jahrestag für 10:30 Uhr
    Public DJ12(12) As Integer
    Public JC12(12) As Integer
    Public DJ14(12) As Integer
    Public JC14(12) As Integer
    Public DJ18(12) As Integer
    Public JC18(12) As Integer
    Public tijh12, tijh24 As Single
    Public DJh12(12) As Long
    Public JCh12(12) As Long
    Public DJh24(12) As Long
    Public JCh24(12) As Long
    Public gcuvam(12) As Single
    Public dcuvam(12) As Single
    Public gcuvbm(12) As Single
    Public dcuvbm(12) As Single
    Public gcuvem(12) As Single
    Public dcuvem(12) As Single
    Public duvam(12) As Single
    Public guvbm(12) As Single
    Public duvbm(12) As Single
    Public guvem(12) As Single
    Public duvem(12) As Single
    Public Guvim(12) As Single
    Public Duvim(12) As Single
    Public Guvemm(12) As Single
    Public FlAziDeg, FlNeigDeg, maxelmax As Single
    Public groundtype As String
    Public SIndex, SIndexProv As Long
    Public CMx(4, 251) As Single
    ''' <summary>
    ''' ParamX and ParamS are sized by the constant nPar, so each holds nPar + 1 = 39 entries (0 to
    ''' 38); changing nPar resizes both together.
    ''' </summary>
    Public ParamX(nPar) As Integer
    Public ParamS(nPar) As String
    ''' <summary>
    ''' hdhcrit_low, hdhcrit_up and cdhcrit are ordinary Public fields rather than constants, so any
    ''' code can change them at run time and later readers see the changed value.
    ''' </summary>
    Public hdhcrit_low As Short = 12
    Public hdhcrit_up As Short = 20
    Public cdhcrit As Short = 24

    Public NotPossFlag As Short

    '###################################################################
    Public SHFGT5, SHF, shfgt15 As Boolean
    ''' <summary>
    ''' In the line above, SHFGT5, SHF and shfgt15 are all Boolean and start as False, like every
    ''' Boolean flag here that has no initializer.
    ''' </summary>
    Public SGF, SHHF As Boolean 'zusätzliche Zahlen falls Monatswerte nach altem Standard, Satteldach
    Public SHHIF As Boolean 'zusätzliche Zahlen für zweisäulige Anlage

    Public Period_Adaption, Period_AdaptionR As Short
    Public GhMaxF As Boolean
    Public Fix_Albedo As Single
    'Für Ta-, Gh-,Dh-Importfunktion
    Public year_simport As Short
    Public generate_temperature_for_hourlyimportdata As Boolean
    Public Gh_WiMo, Gh_SoMo As Short
    Public Gh_year As Short
    Public Ta_WiMo, Ta_SoMo As Short
    Public Ta_year As Short
    Public gen_variante As Short

    Public TL_reduction_factor As Single
    Public TL_varied As Boolean
    Public Tilt_model, diffuse_model As Short
    Public tempvariante As Short
    Public prev_count As Short
    Public nearestGh As Single
    Public nearestTa As Single

    Public scenX As Short

    'Geometrie für Waermeentkopplung
    Public ra As Single
    Public re As Single
    Public rc As Single

    ''' <summary>
    ''' Friend members are visible throughout this assembly but not to other assemblies, unlike the
    ''' Public members around them.
    ''' </summary>
    Friend option_tmy3 As Boolean

    Public plane_incl, plane_azim As Single

    'Importvariablen für Berechnung der Wolkendichteverteilung
    Friend gh_trend, gh_variability, gh_quality As Single
    Friend gh_endperiod, gh_duration, gh_dist_nearest_stats As Short
    Friend tt_dist_nearest_stats As Short

    Public dhimp As Boolean ' für Importtool
    Public lastoutputpath As String
    Public snowlast As Single
    'Daten 1-2 Monate ab jeweiliger Stationen für Prognosemitteln
    Public rr_fut(3, 12) As Single
    Public tt_fut(3, 12) As Single
    Public gh_fut(3, 12) As Single
    Public ydry(12) As Short
    ''' <summary>
    ''' hist_schmiede holds 167 × 1230 = 205,410 Single values, about 822 KB, allocated when the
    ''' module is first used.
    ''' </summary>
    Public hist_schmiede(166, 1229) As Single 'Excel tabelle zum Perioden Anpassung
    Public epy(365, 23) As Single
    Public tgrd(365, 23) As Single
    Public ffx(365, 23) As Single
    Public albedo(365, 23) As Single

    ''' <summary>
    ''' snowdaysMorning and snmax are given explicit zero initial values, which equal the defaults
    ''' for Short and Single.
    ''' </summary>
    Friend snowdaysMorning As Short = 0
    'Formelettext Erfassung
    Public imp_gh As Boolean  ' Wenn TRUE, überschreibt impotierten Daten das GH-Daten für dieselben Orte aus dem METEONORM-Database, TA,TD,FF,RR,RD,DH,DD,LD,PP - dito
    Public imp_ta, imp_td, imp_ff, imp_rr, imp_rd As Boolean
    Public imp_dh, imp_dd, imp_ld, imp_pp As Boolean
    Friend snmax As Single = 0

    'Für Stationsdaten
    Public imp_tdist As Boolean 'importiere mit Danistanz
    Public calc_snow_flag As Boolean

    ''' <summary>
    ''' snt has 8785 elements (0 to 8784), whereas gh1 to gh4 and bm1 to bm4 below have 8784 (0 to
    ''' 8783), one per hour of a 366-day year.
    ''' </summary>
    Friend snt(8784) As Single
    Friend gh1(8783) As Single
    Friend gh2(8783), gh3(8783), gh4(8783) As Single
    Friend bm1(8783), bm2(8783), bm3(8783), bm4(8783) As Single
    Public GkvJ10(4) As Single
    Public GkvJ12(4) As Single
    Public GkvJ14(4) As Single
    Public GkvJ18(4) As Single
    Public GkvJ24(4) As Single

    ''' <summary>
    ''' Monthly arrays declared with (12) hold 13 entries, 0 to 12. The Short-typed ones on the nti
    ''' line below store only whole numbers.
    ''' </summary>
    Public ghmonth(12), DhMonth(12), DkMonth(12), BmMonth(12), dhiori(12), BmhMonth(12) As Single
    Public gcsi(12), beammo(12), gkmonth(12), ghhmonth(12), dhhmonth(12) As Single
    Public tli(12), o3dbi(12), wvdbi(12), wvi(12), o3i(12), aoti(12) As Single
    Friend tti(12), ghi(12), tamindm(12), tamaxdm(12) As Single
    Public ttiori(12), ghiori(12) As Single
    Public ghex(12), ghmme(12), bkmonth(12), dhi(12), bni(12), ghmpi(12), bgi(12) As Single
    Public tddmax(12), tddmin(12) As Single
    Public thmini(12), thmaxi(12) As Single
    Public minti(12), maxti(12), tdi(12) As Single
    Public rhi(12), tsi(12), mxmon(12), tpsi(12), ppi(12) As Single
    Public nti(12), yym(12), ddi(12), rdi(12), sdi(12), rri(12), drrmon(12) As Short
    Public ffi(12), rbilmon(12), irdmon(12), irvmon(12), irumon(12) As Single
    Public ghlumm(12), dhlumm(12) As Single
    Public ffei(12), ffni(12), sdic(12), sdich(12), tldbi(12) As Single
    Public FFAS(12), FFAW(12), FFAN(12), FFAE(12), GnMonth(12), Guvam(12) As Single
    Public tt90(12), gh90(12), tt06(12), tt2100(12) As Single
    Public gh06(12), rr06(12), rr90(12), rr2100(12), rd06(12), rd90(12) As Single
    Public ghparm(12) As Single
    Public aotdbi(12) As Single
    Public rho(12) As Single
    Public bgo(12) As Single
    Public snowmon(12) As Single
    ''' <summary>
    ''' The two-dimensional monthly arrays are 13 months by 6 columns, indexes (0..12, 0..5).
    ''' </summary>
    Public GHi2(12, 5), TTi2(12, 5), Tdi2(12, 5), RHi2(12, 5), FFi2(12, 5) As Single
    Public DDi2(12, 5), RRi2(12, 5), Sdi2(12, 5), Rdi2(12, 5), Dhi2(12, 5) As Single

End Module

''' <summary>
''' Holds the application's user settings as shared properties that read and write the registry
''' through SupExtRegistry, all under one fixed application key, with a section per area such as
''' AppGenSet, AppLabSet, AppPntSet or AppSurSet. On every access each getter passes a section, a
''' key and a built-in default to RegGetValue. Each setter passes the same pair to RegPutValue, so
''' no copy is held here that could go stale. Keys passed through InsUniNam have the current
''' INSUNITS code appended, which keeps one value per drawing unit. Only GenWebFol and PntDecTol do
''' anything beyond the registry calls.
''' </summary>
Public NotInheritable Class MapDefault

    '  Default settings    
    Public Shared Property AliOfsTpl As String
        Get 'Default string format template for offset 
            ' The section and key here must match the ones in the setter below; if they differed,
            ' saved values would never be read back.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "OfsTpl", "[OF]L/R")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "OfsTpl", Value)
        End Set
    End Property
    Public Shared Property AliStaFmt As String
        Get 'Default text format for station 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "StaFmt", "0+00.00")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "StaFmt", Value)
        End Set
    End Property
    Public Shared Property AliStaTpl As String
        Get 'Default string format template for station 
            ' The station has both a text format (AliStaFmt) and this template, stored under the
            ' separate keys StaFmt and StaTpl.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "StaTpl", "[ST]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "StaTpl", Value)
        End Set
    End Property
    Public Shared Property AliLeaFmt As String
        Get 'Default string format template for offset 
            ' Unlike the other Ali properties, this one lives in AppAliSet, and its key is SymFmt
            ' rather than a name matching the property; the getter and the setter must both use
            ' that key.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppAliSet", "SymFmt", "[ST,2]\P[OF,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppAliSet", "SymFmt", Value)
        End Set
    End Property
    Public Shared Property DisFldOff As Boolean
        Get 'Default display formatting of alignment field offsets 
            ' Returns True until a value is stored; DisPlnLtp is the only display setting here
            ' whose built-in default is False.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "FldOff", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "FldOff", Value)
        End Set
    End Property
    Public Shared Property DisGlyTog As Boolean
        Get 'Default display toggling of glyphs 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "GlyTog", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "GlyTog", Value)
        End Set
    End Property
    Public Shared Property DisPlnLtp As Boolean
        Get 'Default display plan linetype
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "PlnLtp", False)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PlnLtp", Value)
        End Set
    End Property
    Public Shared Property GenBrgSpc As String
        Get 'Default bearing space placeholder 
            ' The built-in default is a single space character, so an unset value still gives
            ' callers one blank.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "BrgSpc", " ")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "BrgSpc", Value)
        End Set
    End Property
    Public Shared Property GenDatFol As String
        Get 'Default data folder 
            ' The fallback path is rebuilt from the application's own folder on every read, even
            ' when a stored value exists, because the argument is evaluated before RegGetValue
            ' runs. Unlike GenWebFol, this folder is never created here.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DatFol", My.Application.Info.DirectoryPath & "\Data")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DatFol", Value)
        End Set
    End Property
    Public Shared Property GenDynUpd As Boolean
        Get 'Default allow dynamic updates 
            ' Dynamic updates are allowed unless False has been stored.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DynUpd", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DynUpd", Value)
        End Set
    End Property
    Public Shared Property GenPntFol As String
        Get 'Default points folder 
            ' Same pattern as GenDatFol: the default is a Points folder beside the application,
            ' and its existence isn't checked.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "PntFol", My.Application.Info.DirectoryPath & "\Points")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PntFol", Value)
        End Set
    End Property
    Public Shared Property GenSymFol As String
        Get 'Default symbols folder 
            ' Like the data and points folders, the default sits under the application directory,
            ' and nothing here checks that it exists.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "SymFol", My.Application.Info.DirectoryPath & "\Symbols")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "SymFol", Value)
        End Set
    End Property
    Public Shared Property GenUseAzi As Boolean
        Get 'Default bearing as azimuth 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "UseAzi", False)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "UseAzi", Value)
        End Set
    End Property
    Public Shared Property GenWebFol As String
        Get 'Default web browser cache folder 
            ' Path.GetTempPath returns a path ending in a directory separator, so appending the
            ' folder name directly gives a child of the user's temp folder.
            Dim FolPth As String = System.IO.Path.GetTempPath() & "Web Map Cache"
            Dim ObfPth As String = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "WebFol", FolPth)
            ' The folder is created on every read if it is missing, whether the path came from the
            ' registry or the default, so callers can write into it at once. CreateDirectory also
            ' creates any missing parent folders.
            If Not IO.Directory.Exists(ObfPth) Then IO.Directory.CreateDirectory(ObfPth)
            Return ObfPth
        End Get
        Set(ByVal Value As String)
            ' Creating the folder before storing means a path that can't be created raises here
            ' and is never written to the registry.
            If Not IO.Directory.Exists(Value) Then IO.Directory.CreateDirectory(Value)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "WebFol", Value)
        End Set
    End Property
    Public Shared Property GeoBorBlk As String
        Get 'Default bore block 
            ' The bore settings share section AppGeoSet; the default block name and layer are
            ' plain literals that don't depend on drawing units.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorBlk", "BOREHOLE")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorBlk", Value)
        End Set
    End Property
    Public Shared Property GeoBorLay As String
        Get 'Default bore layer 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorLay", "Boreholes")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorLay", Value)
        End Set
    End Property
    Public Shared Property GeoBorScl As Single
        Get 'Default bore scale 
            ' The Return converts the result to Single, so callers always get that type even
            ' though the default literal is a Double.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorScl", 200.0)
        End Get
        Set(ByVal Value As Single)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorScl", Value)
        End Set
    End Property
    Public Shared Property GeoBorTag As String
        Get 'Default bore tag 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorTag", "NAME")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorTag", Value)
        End Set
    End Property
    Public Shared Property GeoCstFil As String 'Geodata criteria filter 
        Get 'Default geodata criteria filter 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "CstFil", "")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "CstFil", Value)
        End Set
    End Property
    Public Shared Property HtmBakCol As String
        Get 'Default HTML page background color 
            ' The HTML settings all sit in AppGenSet and are kept as strings, with colors as hex
            ' codes that carry a leading #.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmBak", "#323232")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmBak", Value)
        End Set
    End Property
    Public Shared Property HtmBdrCol As String
        Get 'Default HTML row Border Color 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmBdc", "#FFFFFF")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmBdc", Value)
        End Set
    End Property
    Public Shared Property HtmForCol As String
        Get 'Default HTML text font color 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmFor", "#FFFFFF")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmFor", Value)
        End Set
    End Property
    Public Shared Property HtmFntNam As String
        Get 'Default HTML text font name 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmFnt", "Arial")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmFnt", Value)
        End Set
    End Property
    Public Shared Property HtmFntSiz As String
        Get 'Default HTML text font size
            ' The size is stored and returned as text rather than a number, so callers that need
            ' arithmetic must parse it.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmSiz", "2")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmSiz", Value)
        End Set
    End Property
    Public Shared Property LblAreTpl As String
        Get 'Default area label template 
            ' InsUniNam appends the INSUNITS code to the key, so with INSUNITS 2 this reads
            ' AreTpl002 and with 4 it reads AreTpl004. Each unit keeps its own template, and all
            ' of them start from this same literal until one is saved.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("AreTpl"), "[AC,2] Sq.Ft.\P[AA,3] Acres")
        End Get
        Set(ByVal Value As String)
            ' The setter keys by the unit current at the time of writing, so a template saved
            ' while INSUNITS is 2 is not returned after INSUNITS changes to 4.
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("AreTpl"), Value)
        End Set
    End Property
    Public Shared Property LblCrvTop As String
        Get 'Default curve top left position label template 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("CrvTop"), "L=[AL,2] D=[DA,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("CrvTop"), Value)
        End Set
    End Property
    Public Shared Property LblCrvBot As String
        Get 'Default curve bottom right position label template 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("CrvBot"), "R=[RL,2] C=[CL,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("CrvBot"), Value)
        End Set
    End Property
    Public Shared Property LblCrvSpc As String
        Get 'Default curve text top space 
            ' Unlike its curve neighbours, CrvSpc is not passed through InsUniNam, so one value
            ' applies to every drawing unit; it is held as text.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "CrvSpc", "1.5")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "CrvSpc", Value)
        End Set
    End Property
    Public Shared Property LblCrvMin As String
        Get ' Default length curve should be before placing leader
            ' The minimum length is keyed per unit and stored as text, such as 50.0, so each unit
            ' can hold its own threshold and callers must parse it before comparing it with a
            ' length.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("CrvMin"), "50.0")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("CrvMin"), Value)
        End Set
    End Property
    Public Shared Property LblLinBlk As String
        Get 'Default line text block 
            ' The default block name depends on the host: if the active editor's ProductName,
            ' upper-cased, equals the literal in the comparison, LabLinDyn is used, otherwise
            ' LabLinStd. This check runs on every read, even when a value is stored, and the key
            ' itself is not unit-specific.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "LinBlk", IIf(SupExtEditor.ProductName(SupExtEditor.ActEdt).ToUpper = "AUTOCAD", "LabLinDyn", "LabLinStd"))
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "LinBlk", Value)
        End Set
    End Property
    Public Shared Property LblLinVis As String
        Get 'Default line text block visibility 
            ' Uses the same product test as LblLinBlk to pick its default; IIf evaluates both
            ' arms, which costs nothing here because both are literals.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "LinVis", IIf(SupExtEditor.ProductName(SupExtEditor.ActEdt).ToUpper = "AUTOCAD", "None", ""))
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "LinVis", Value)
        End Set
    End Property
    Public Shared Property LblLinTop As String
        Get 'Default top line text label template 
            ' The top and bottom line templates are keyed per unit like the area template, so a
            ' drawing that switches INSUNITS picks up a different stored pair.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LinTop"), "[BR,0]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LinTop"), Value)
        End Set
    End Property
    Public Shared Property LblLinBot As String
        Get 'Default bottom line text label template 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LinBot"), "[HD,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LinBot"), Value)
        End Set
    End Property
    Public Shared Property LblLinMin As String
        Get ' Default length line should be before placing leader
            ' The default threshold is the text 40.0, kept per unit; LblCrvMin holds the matching
            ' value for curves.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LinMin"), "40.0")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LinMin"), Value)
        End Set
    End Property
    Public Shared Property LblLeaCrd As String
        Get 'Default leadered coordinate label template 
            ' The three leadered templates (coordinate, curve and line) are each keyed per unit
            ' through InsUniNam, so changing one while in one unit leaves the other units' values
            ' untouched.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LeaCrd"), "N:[NC,2]\PE:[EC,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LeaCrd"), Value)
        End Set
    End Property
    Public Shared Property LblLeaCrv As String
        Get 'Default leadered curve label template 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LeaCrv"), "R=[RL,2]\PL=[AL,2]\PD=[DA,0]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LeaCrv"), Value)
        End Set
    End Property
    Public Shared Property LblLeaLin As String
        Get 'Default leadered line label template 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("LeaLin"), "[BR,0]\P[HD,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("LeaLin"), Value)
        End Set
    End Property
    Public Shared Property LblSizUpd As Boolean
        Get 'Default Size update 
            ' Uses the same key name, SizUpd, as PntSizUpd, but in AppLabSet rather than
            ' AppPntSet, so the two flags are stored separately.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "SizUpd", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "SizUpd", Value)
        End Set
    End Property
    Public Shared Property LblSlpTpl As String
        Get 'Default slope label template 
            ' The slope template is keyed per unit like the other label templates.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", InsUniNam("SlpTpl"), "[PG,1]%\P[SD,2]")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", InsUniNam("SlpTpl"), Value)
        End Set
    End Property
    Public Shared Property LblTxtOri As Boolean
        Get 'Default toggle display of text orientation reaches
            Return SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "TxtOri", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "TxtOri", Value)
        End Set
    End Property
    Public Shared Property ParIncExt As Boolean
        Get 'Default toggle include length in exported parcel csv files 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppParSet", "IncExt", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppParSet", "IncExt", Value)
        End Set
    End Property
    Public Shared Property PntAttNam As String
        Get 'Default point attribute name 
            ' The value is one string holding several names separated by commas, so callers must
            ' split it.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttNam", "POINT,PN,PNTNUM,PNTNO,PT#")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttNam", Value)
        End Set
    End Property
    Public Shared Property PntAttDes As String
        Get 'Default point attribute description 
            ' PntAttDes and PntAttElv use the same comma-separated form.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttDes", "DESCRIPTION,DESC,DESC2,PNTDES,PD")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttDes", Value)
        End Set
    End Property
    Public Shared Property PntAttElv As String
        Get 'Default point attribute elevation 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttElv", "ELEVATION,ELEV,ELEV2,PNTELV,ZC")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttElv", Value)
        End Set
    End Property
    Public Shared Property PntDecTol As Integer
        Get 'Default point decimal tolerance
            ' Stored in AppGenSet rather than AppPntSet with the other point settings; the default
            ' is 6.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DecTol", 6)
        End Get
        Set(ByVal Value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DecTol", Value)
            ' Writing also assigns AppPntDec, so the in-memory value matches the store at once.
            ' Reading never touches AppPntDec, so the getter doesn't copy a registry value changed
            ' elsewhere into it.
            AppPntDec = Value
        End Set
    End Property
    Public Shared Property PntPmtDes As Boolean
        Get 'Default on Prompt for Description
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PmtDes", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PmtDes", Value)
        End Set
    End Property
    Public Shared Property PntPmtElv As Boolean
        Get 'Default on Prompt for Elevation
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PmtElv", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PmtElv", Value)
        End Set
    End Property
    Public Shared Property PntSymNam As String
        Get 'Default point symbol name 
            ' The default symbol name is SurveyPoint; this key is not keyed per unit.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "SymNam", "SurveyPoint")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "SymNam", Value)
        End Set
    End Property
    Public Shared Property PntSizUpd As Boolean
        Get 'Default point symbol update 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "SizUpd", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "SizUpd", Value)
        End Set
    End Property
    Public Shared Property PntTxtFmt As String
        Get 'Default point text format template 
            ' Another comma-separated string; the default lists five single-letter fields in
            ' order.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "TxtFmt", "P,N,E,Z,D")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "TxtFmt", Value)
        End Set
    End Property
    Public Shared Property SurColMaj As Integer
        Get 'Default color of major contour lines 
            ' Contour colors are stored as Integers, with separate keys for major and minor lines.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "ColMaj", 140)
        End Get
        Set(ByVal Value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "ColMaj", Value)
        End Set
    End Property
    Public Shared Property SurColMin As Integer
        Get 'Default color of minor contour lines 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "ColMin", 8)
        End Get
        Set(ByVal Value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "ColMin", Value)
        End Set
    End Property
    Public Shared Property SurDrwCon As Boolean
        Get 'Default draw contours state according to whether or not to update geometry 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwCon", False)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwCon", Value)
        End Set
    End Property
    Public Shared Property SurDrwInt As Single
        Get 'Default surface draw interval 
            ' The drawing interval is a Single while the triangle limit below is an Integer; both
            ' live in AppSurSet and are not keyed per unit.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwInt", 2.0)
        End Get
        Set(ByVal Value As Single)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwInt", Value)
        End Set
    End Property
    Public Shared Property SurDrwMax As Integer
        Get 'Default surface draw maximum triangles 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwMax", 64000)
        End Get
        Set(ByVal Value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwMax", Value)
        End Set
    End Property
    Public Shared Property SurDrwBnd As Boolean
        Get 'Default surface draw boundary state 
            ' Boundary drawing defaults to on and TIN drawing to off; each Boolean has its own
            ' AppSurSet key.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwBnd", True)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwBnd", Value)
        End Set
    End Property
    Public Shared Property SurDrwTin As Boolean
        Get 'Default surface draw tin state 
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwTin", False)
        End Get
        Set(ByVal Value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwTin", Value)
        End Set
    End Property
    Public Shared Property SurSptFmt As String
        Get 'Default slope percent text format template 
            ' Keyed per unit through InsUniNam like the label templates, so the slope percent
            ' format can differ for each INSUNITS setting. The default is a numeric format string
            ' with two decimals.
            Return SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", InsUniNam("SptFmt"), "0.00")
        End Get
        Set(ByVal Value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", InsUniNam("SptFmt"), Value)
        End Set
    End Property

End Class

' Exposes the add-in's saved settings as shared properties, with no instance state and nothing
' cached. Each getter reads one value through SupExtRegistry.RegGetValue under "MapWorks", a
' section such as AppGenSet, AppLabSet or AppSurSet, and a key, and each setter writes it back
' with RegPutValue. Because nothing is cached, every read goes back to RegGetValue. The ACAD
' compile symbol chooses AutoCAD namespaces, and otherwise Bricscad and Teigha ones, so the class
' builds for either host. Label templates and the spot format pass their key through
' AppShared.InsUniNam, which stores them separately for each INSUNITS value of the active drawing.
#If ACAD Then
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
#Else
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
#End If

Imports System.IO

Imports TorneTix.SupExtEditor

''' <summary>
''' MapDefault : Static Class to set default app control values in this environment.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class MapDefault
    ''' <summary>
    ''' The getter and setter of each property here must name the same section and key; if they
    ''' differ, a saved value is written where the getter never looks.
    ''' </summary>
    Public Shared Property AliOfsTpl() As String
        Get
            ' The last argument is the default handed to RegGetValue with the section and key,
            ' here the template "[OF]L/R".
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "OfsTpl", "[OF]L/R"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "OfsTpl", value)
        End Set
    End Property
    Public Shared Property AliStaFmt() As String
        Get
            ' The format string "0+00.00" is kept as plain text; how it is applied is left to the
            ' callers that read it.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "StaFmt", "0+00.00"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "StaFmt", value)
        End Set
    End Property
    Public Shared Property AliStaTpl() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "StaTpl", "[ST]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "StaTpl", value)
        End Set
    End Property
    ''' <summary>
    ''' The section is AppAliSet and the key is SymFmt, which does not follow the property name.
    ''' Renaming the property keeps existing saved values, but changing the key string strands them.
    ''' </summary>
    Public Shared Property AliLeaFmt() As String
        Get
            ' The default contains \P, the MText paragraph break, so the text it produces spans
            ' two lines.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppAliSet", "SymFmt", "[ST,2]\P[OF,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppAliSet", "SymFmt", value)
        End Set
    End Property
    Public Shared Property DisFldOff() As Boolean
        Get
            ' Boolean defaults are passed as Boolean literals, and the result comes back through a
            ' Boolean property.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "FldOff", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "FldOff", value)
        End Set
    End Property
    Public Shared Property DisGlyTog() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "GlyTog", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "GlyTog", value)
        End Set
    End Property
    Public Shared Property DisPlnLtp() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "PlnLtp", False))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PlnLtp", value)
        End Set
    End Property
    Public Shared Property GenBrgSpc() As String
        Get
            ' The default is a single space character, not an empty string.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "BrgSpc", " "))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "BrgSpc", value)
        End Set
    End Property
    Public Shared Property GenDatFol() As String
        Get
            ' The default is a Data folder under the application directory given by
            ' My.Application.Info.DirectoryPath. Unlike GenWebFol, neither accessor here creates
            ' the folder, so it may not exist.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DatFol", My.Application.Info.DirectoryPath & "\Data"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DatFol", value)
        End Set
    End Property
    Public Shared Property GenDynUpd() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DynUpd", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DynUpd", value)
        End Set
    End Property
    Public Shared Property GenPntFol() As String
        Get
            ' Built the same way as GenDatFol, with a Points subfolder and no folder creation.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "PntFol", My.Application.Info.DirectoryPath & "\Points"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "PntFol", value)
        End Set
    End Property
    Public Shared Property GenSymFol() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "SymFol", My.Application.Info.DirectoryPath & "\Symbols"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "SymFol", value)
        End Set
    End Property
    Public Shared Property GenUseAzi() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "UseAzi", False))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "UseAzi", value)
        End Set
    End Property
    ''' <summary>
    ''' Both accessors make sure the folder exists, so callers can write into the returned path
    ''' straight away.
    ''' </summary>
    Public Shared Property GenWebFol() As String
        Get
            ' Path.GetTempPath ends with a directory separator, so plain concatenation gives a
            ' subfolder named "Web Map Cache" inside the temp directory.
            Dim CacFol As String = Path.GetTempPath & "Web Map Cache"
            Dim WebFol As String = SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "WebFol", CacFol)
            ' This check runs on every read, so a deleted folder is recreated on the next access.
            ' CreateDirectory also builds any missing parent folders, and it throws if the saved
            ' path is invalid or cannot be created.
            If Not Directory.Exists(WebFol) Then Directory.CreateDirectory(WebFol)
            Return (WebFol)
        End Get
        Set(ByVal value As String)
            ' The folder is created before the value is saved, so a path that CreateDirectory
            ' rejects throws here and the previously saved value stays in place.
            If Not Directory.Exists(value) Then Directory.CreateDirectory(value)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "WebFol", value)
        End Set
    End Property

    Public Shared Property GeoBorBlk() As String
        Get
            ' The borehole settings form the AppGeoSet section, which is separate from the general
            ' AppGenSet settings.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorBlk", "BOREHOLE"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorBlk", value)
        End Set
    End Property
    Public Shared Property GeoBorLay() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorLay", "Boreholes"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorLay", value)
        End Set
    End Property
    Public Shared Property GeoBorScl() As Single
        Get
            ' The default is the Double literal 200.0, and the result is returned as Single, so it
            ' is narrowed to single precision.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorScl", 200.0))
        End Get
        Set(ByVal value As Single)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorScl", value)
        End Set
    End Property
    Public Shared Property GeoBorTag() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "BorTag", "NAME"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "BorTag", value)
        End Set
    End Property
    Public Shared Property GeoCstFil() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGeoSet", "CstFil", ""))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGeoSet", "CstFil", value)
        End Set
    End Property
    Public Shared Property HtmBakCol() As String
        Get
            ' The HTML settings hold hex colour strings and a font name. Their keys (HtmBak,
            ' HtmBdc, HtmFor, HtmFnt, HtmSiz) do not match the property names, so trace saved
            ' values by key.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmBak", "#323232"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmBak", value)
        End Set
    End Property
    Public Shared Property HtmBdrCol() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmBdc", "#FFFFFF"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmBdc", value)
        End Set
    End Property
    Public Shared Property HtmForCol() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmFor", "#FFFFFF"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmFor", value)
        End Set
    End Property
    Public Shared Property HtmFntNam() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmFnt", "Arial"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmFnt", value)
        End Set
    End Property
    Public Shared Property HtmFntSiz() As String
        Get
            ' The size is kept as the string "2", not as a number.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "HtmSiz", "2"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "HtmSiz", value)
        End Set
    End Property
    ''' <summary>
    ''' InsUniNam appends INSUNITS formatted as three digits. With INSUNITS = 2 the key becomes
    ''' "AreTpl002", and with 6 it becomes "AreTpl006". Each unit therefore keeps its own template,
    ''' and the default applies to any unit that has not been saved yet.
    ''' </summary>
    Public Shared Property LblAreTpl() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("AreTpl"), "[AC,2] Sq.Ft.\P[AA,3] Acres"))
        End Get
        Set(ByVal value As String)
            ' The key is worked out again when the setter runs. A value saved under one INSUNITS
            ' is not seen after the drawing's unit changes, so the getter and setter must both
            ' wrap the base name with InsUniNam.
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("AreTpl"), value)
        End Set
    End Property
    Public Shared Property LblCrvTop() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvTop"), "L=[AL,2] D=[DA,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvTop"), value)
        End Set
    End Property
    Public Shared Property LblCrvBot() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvBot"), "R=[RL,2] C=[CL,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvBot"), value)
        End Set
    End Property
    Public Shared Property LblCrvSpc() As String
        Get
            ' Unlike LblCrvMin and the curve templates, this key has no unit suffix, so one
            ' spacing value serves every INSUNITS setting. Numbers in this group are stored as
            ' strings, and parsing them is left to callers.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "CrvSpc", "1.5"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "CrvSpc", value)
        End Set
    End Property
    Public Shared Property LblCrvMin() As String
        Get
            ' The default "50.0" is a string and depends on the unit; with INSUNITS = 1 it is read
            ' from key "CrvMin001".
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvMin"), "50.0"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("CrvMin"), value)
        End Set
    End Property
    ''' <summary>
    ''' The default depends on the host. When ProductName(ActEdt()) in upper case equals "AUTOCAD",
    ''' the default is "LabLinDyn"; otherwise it is "LabLinStd".
    ''' </summary>
    Public Shared Property LblLinBlk() As String
        Get
            ' IIf and its host test run on every read, even when a saved value exists, because
            ' arguments are evaluated before RegGetValue is called. IIf returns Object, and that
            ' Object is passed on as the default.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "LinBlk", IIf(ProductName(ActEdt()).ToUpper = "AUTOCAD", "LabLinDyn", "LabLinStd")))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "LinBlk", value)
        End Set
    End Property
    Public Shared Property LblLinVis() As String
        Get
            ' This uses the same host test as LblLinBlk; on other hosts the default is an empty
            ' string.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "LinVis", IIf(ProductName(ActEdt()).ToUpper = "AUTOCAD", "None", "")))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "LinVis", value)
        End Set
    End Property
    Public Shared Property LblLinTop() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinTop"), "[BR,0]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinTop"), value)
        End Set
    End Property
    Public Shared Property LblLinBot() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinBot"), "[HD,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinBot"), value)
        End Set
    End Property
    Public Shared Property LblLinMin() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinMin"), "40.0"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LinMin"), value)
        End Set
    End Property
    Public Shared Property LblLeaCrd() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaCrd"), "N:[NC,2]\PE:[EC,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaCrd"), value)
        End Set
    End Property
    Public Shared Property LblLeaCrv() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaCrv"), "R=[RL,2]\PL=[AL,2]\PD=[DA,0]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaCrv"), value)
        End Set
    End Property
    Public Shared Property LblLeaLin() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaLin"), "[BR,0]\P[HD,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("LeaLin"), value)
        End Set
    End Property
    Public Shared Property LblSizUpd() As Boolean
        Get
            ' This shares the key name SizUpd with PntSizUpd but lives in AppLabSet rather than
            ' AppPntSet, so the two flags are stored independently.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "SizUpd", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "SizUpd", value)
        End Set
    End Property
    Public Shared Property LblSlpTpl() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", AppShared.InsUniNam("SlpTpl"), "[PG,1]%\P[SD,2]"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", AppShared.InsUniNam("SlpTpl"), value)
        End Set
    End Property
    Public Shared Property LblTxtOri() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppLabSet", "TxtOri", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppLabSet", "TxtOri", value)
        End Set
    End Property
    Public Shared Property ParIncExt() As Boolean
        Get
            ' This is the only setting in the AppParSet section.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppParSet", "IncExt", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppParSet", "IncExt", value)
        End Set
    End Property
    Public Shared Property PntAttNam() As String
        Get
            ' The default is one comma-separated string of tag names, and the whole list is saved
            ' as a single value. PntAttDes and PntAttElv follow the same pattern.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttNam", "POINT,PN,PNTNUM,PNTNO,PT#"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttNam", value)
        End Set
    End Property
    Public Shared Property PntAttDes() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttDes", "DESCRIPTION,DESC,DESC2,PNTDES,PD"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttDes", value)
        End Set
    End Property
    Public Shared Property PntAttElv() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "AttElv", "ELEVATION,ELEV,ELEV2,PNTELV,ZC"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "AttElv", value)
        End Set
    End Property
    Public Shared Property PntDecTol() As Integer
        Get
            ' This is saved in AppGenSet, not AppPntSet, despite the Pnt prefix.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppGenSet", "DecTol", 6))
        End Get
        Set(ByVal value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppGenSet", "DecTol", value)
            ' After the registry write, the setter copies the value into AppSupport.AppPntDec so
            ' that field matches what was saved. The getter never touches AppPntDec.
            AppSupport.AppPntDec = value
        End Set
    End Property
    Public Shared Property PntPmtDes() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PmtDes", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PmtDes", value)
        End Set
    End Property
    Public Shared Property PntPmtElv() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "PmtElv", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "PmtElv", value)
        End Set
    End Property
    Public Shared Property PntSymNam() As String
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "SymNam", "SurveyPoint"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "SymNam", value)
        End Set
    End Property
    Public Shared Property PntSizUpd() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "SizUpd", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "SizUpd", value)
        End Set
    End Property
    Public Shared Property PntTxtFmt() As String
        Get
            ' The default is a comma-separated sequence of single letters saved as one string.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppPntSet", "TxtFmt", "P,N,E,Z,D"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppPntSet", "TxtFmt", value)
        End Set
    End Property
    Public Shared Property SurColMaj() As Integer
        Get
            ' This and SurColMin use separate keys, ColMaj and ColMin, in AppSurSet, with Integer
            ' defaults 140 and 8.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "ColMaj", 140))
        End Get
        Set(ByVal value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "ColMaj", value)
        End Set
    End Property
    Public Shared Property SurColMin() As Integer
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "ColMin", 8))
        End Get
        Set(ByVal value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "ColMin", value)
        End Set
    End Property
    Public Shared Property SurDrwCon() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwCon", False))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwCon", value)
        End Set
    End Property
    Public Shared Property SurDrwInt() As Single
        Get
            ' As with GeoBorScl, the Double literal 2.0 is returned through a Single property.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwInt", 2.0))
        End Get
        Set(ByVal value As Single)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwInt", value)
        End Set
    End Property
    Public Shared Property SurDrwMax() As Integer
        Get
            ' The default 64000 is an Integer literal and fits the property type without
            ' narrowing.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwMax", 64000))
        End Get
        Set(ByVal value As Integer)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwMax", value)
        End Set
    End Property
    Public Shared Property SurDrwBnd() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwBnd", True))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwBnd", value)
        End Set
    End Property
    Public Shared Property SurDrwTin() As Boolean
        Get
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", "DrwTin", False))
        End Get
        Set(ByVal value As Boolean)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", "DrwTin", value)
        End Set
    End Property
    Public Shared Property SurSptFmt() As String
        Get
            ' The spot format is the only AppSurSet setting keyed per unit. With INSUNITS = 4 it
            ' is read and written as "SptFmt004", while the other surface keys are shared across
            ' all units.
            Return (SupExtRegistry.RegGetValue("MapWorks", "AppSurSet", AppShared.InsUniNam("SptFmt"), "0.00"))
        End Get
        Set(ByVal value As String)
            SupExtRegistry.RegPutValue("MapWorks", "AppSurSet", AppShared.InsUniNam("SptFmt"), value)
        End Set
    End Property
End Class

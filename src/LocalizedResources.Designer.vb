<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class LocalizedResources

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend Sub New()
        MyBase.New()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property Manager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As New Global.System.Resources.ResourceManager("ESClient10.res", GetType(LocalizedResources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Friend Shared ReadOnly Property ControlPropertiesIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("ControlProperties_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property CoverPageRemoveIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("CoverPageRemove_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property CreateDiagramIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("CreateDiagram_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property CreateReportIcon24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("CreateReport_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property CreateReportIcon32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("CreateReport_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property EditCitationIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("EditCitation_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FileLinksToFilesIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FileLinksToFiles_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FilePrintIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FilePrint_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FileSaveIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FileSave_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FrameCreateLeftIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FrameCreateLeft_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FunctionsDateTimeInsertGalleryIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FunctionsDateTimeInsertGallery_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property FunctionsLookupReferenceInsertGalleryIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("FunctionsLookupReferenceInsertGallery_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property GoLeftToRightIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("GoLeftToRight_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property GoRtlIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("GoRtl_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property HelpIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("Help_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property HighImportanceIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("HighImportance_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property HyperlinkInsertIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("HyperlinkInsert_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property MacroConditionsIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("MacroConditions_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property MergeCellsIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("MergeCells_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property PictureInsertFromFileIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("PictureInsertFromFile_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR1() As String
        Get
            Return Manager.GetString("R1", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR10() As String
        Get
            Return Manager.GetString("R10", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR1000() As String
        Get
            Return Manager.GetString("R1000", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR11() As String
        Get
            Return Manager.GetString("R11", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR12() As String
        Get
            Return Manager.GetString("R12", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR13() As String
        Get
            Return Manager.GetString("R13", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR14() As String
        Get
            Return Manager.GetString("R14", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR15() As String
        Get
            Return Manager.GetString("R15", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR16() As String
        Get
            Return Manager.GetString("R16", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR17() As String
        Get
            Return Manager.GetString("R17", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR18() As String
        Get
            Return Manager.GetString("R18", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR2() As String
        Get
            Return Manager.GetString("R2", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR20() As String
        Get
            Return Manager.GetString("R20", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR21() As String
        Get
            Return Manager.GetString("R21", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR22() As String
        Get
            Return Manager.GetString("R22", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR23() As String
        Get
            Return Manager.GetString("R23", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24() As String
        Get
            Return Manager.GetString("R24", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24500() As String
        Get
            Return Manager.GetString("R24500", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24501() As String
        Get
            Return Manager.GetString("R24501", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24502() As String
        Get
            Return Manager.GetString("R24502", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24503() As String
        Get
            Return Manager.GetString("R24503", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24504() As String
        Get
            Return Manager.GetString("R24504", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24505() As String
        Get
            Return Manager.GetString("R24505", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24506() As String
        Get
            Return Manager.GetString("R24506", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24507() As String
        Get
            Return Manager.GetString("R24507", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24508() As String
        Get
            Return Manager.GetString("R24508", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24509() As String
        Get
            Return Manager.GetString("R24509", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24510() As String
        Get
            Return Manager.GetString("R24510", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24511() As String
        Get
            Return Manager.GetString("R24511", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24512() As String
        Get
            Return Manager.GetString("R24512", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24513() As String
        Get
            Return Manager.GetString("R24513", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24514() As String
        Get
            Return Manager.GetString("R24514", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24515() As String
        Get
            Return Manager.GetString("R24515", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24516() As String
        Get
            Return Manager.GetString("R24516", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24517() As String
        Get
            Return Manager.GetString("R24517", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24518() As String
        Get
            Return Manager.GetString("R24518", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24519() As String
        Get
            Return Manager.GetString("R24519", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24520() As String
        Get
            Return Manager.GetString("R24520", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24521() As String
        Get
            Return Manager.GetString("R24521", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24522() As String
        Get
            Return Manager.GetString("R24522", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24523() As String
        Get
            Return Manager.GetString("R24523", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24524() As String
        Get
            Return Manager.GetString("R24524", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24525() As String
        Get
            Return Manager.GetString("R24525", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24526() As String
        Get
            Return Manager.GetString("R24526", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24527() As String
        Get
            Return Manager.GetString("R24527", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24528() As String
        Get
            Return Manager.GetString("R24528", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24529() As String
        Get
            Return Manager.GetString("R24529", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24530() As String
        Get
            Return Manager.GetString("R24530", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24531() As String
        Get
            Return Manager.GetString("R24531", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24532() As String
        Get
            Return Manager.GetString("R24532", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24533() As String
        Get
            Return Manager.GetString("R24533", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24534() As String
        Get
            Return Manager.GetString("R24534", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24535() As String
        Get
            Return Manager.GetString("R24535", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24536() As String
        Get
            Return Manager.GetString("R24536", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24537() As String
        Get
            Return Manager.GetString("R24537", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24538() As String
        Get
            Return Manager.GetString("R24538", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24539() As String
        Get
            Return Manager.GetString("R24539", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24540() As String
        Get
            Return Manager.GetString("R24540", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24541() As String
        Get
            Return Manager.GetString("R24541", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24542() As String
        Get
            Return Manager.GetString("R24542", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24543() As String
        Get
            Return Manager.GetString("R24543", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24544() As String
        Get
            Return Manager.GetString("R24544", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24545() As String
        Get
            Return Manager.GetString("R24545", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24546() As String
        Get
            Return Manager.GetString("R24546", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24547() As String
        Get
            Return Manager.GetString("R24547", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24548() As String
        Get
            Return Manager.GetString("R24548", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24549() As String
        Get
            Return Manager.GetString("R24549", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24550() As String
        Get
            Return Manager.GetString("R24550", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24551() As String
        Get
            Return Manager.GetString("R24551", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24552() As String
        Get
            Return Manager.GetString("R24552", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24553() As String
        Get
            Return Manager.GetString("R24553", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24554() As String
        Get
            Return Manager.GetString("R24554", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24555() As String
        Get
            Return Manager.GetString("R24555", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24556() As String
        Get
            Return Manager.GetString("R24556", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24557() As String
        Get
            Return Manager.GetString("R24557", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24558() As String
        Get
            Return Manager.GetString("R24558", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24559() As String
        Get
            Return Manager.GetString("R24559", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24560() As String
        Get
            Return Manager.GetString("R24560", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24561() As String
        Get
            Return Manager.GetString("R24561", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24562() As String
        Get
            Return Manager.GetString("R24562", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24563() As String
        Get
            Return Manager.GetString("R24563", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24564() As String
        Get
            Return Manager.GetString("R24564", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24565() As String
        Get
            Return Manager.GetString("R24565", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24566() As String
        Get
            Return Manager.GetString("R24566", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24567() As String
        Get
            Return Manager.GetString("R24567", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24568() As String
        Get
            Return Manager.GetString("R24568", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24569() As String
        Get
            Return Manager.GetString("R24569", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24570() As String
        Get
            Return Manager.GetString("R24570", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24571() As String
        Get
            Return Manager.GetString("R24571", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24572() As String
        Get
            Return Manager.GetString("R24572", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24573() As String
        Get
            Return Manager.GetString("R24573", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24574() As String
        Get
            Return Manager.GetString("R24574", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24575() As String
        Get
            Return Manager.GetString("R24575", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24576() As String
        Get
            Return Manager.GetString("R24576", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24577() As String
        Get
            Return Manager.GetString("R24577", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24578() As String
        Get
            Return Manager.GetString("R24578", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24579() As String
        Get
            Return Manager.GetString("R24579", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24580() As String
        Get
            Return Manager.GetString("R24580", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24581() As String
        Get
            Return Manager.GetString("R24581", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24582() As String
        Get
            Return Manager.GetString("R24582", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24583() As String
        Get
            Return Manager.GetString("R24583", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24584() As String
        Get
            Return Manager.GetString("R24584", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24585() As String
        Get
            Return Manager.GetString("R24585", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24586() As String
        Get
            Return Manager.GetString("R24586", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24587() As String
        Get
            Return Manager.GetString("R24587", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24588() As String
        Get
            Return Manager.GetString("R24588", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24589() As String
        Get
            Return Manager.GetString("R24589", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24590() As String
        Get
            Return Manager.GetString("R24590", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24591() As String
        Get
            Return Manager.GetString("R24591", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24592() As String
        Get
            Return Manager.GetString("R24592", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24593() As String
        Get
            Return Manager.GetString("R24593", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24594() As String
        Get
            Return Manager.GetString("R24594", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24595() As String
        Get
            Return Manager.GetString("R24595", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24596() As String
        Get
            Return Manager.GetString("R24596", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24597() As String
        Get
            Return Manager.GetString("R24597", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24598() As String
        Get
            Return Manager.GetString("R24598", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR24599() As String
        Get
            Return Manager.GetString("R24599", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR25() As String
        Get
            Return Manager.GetString("R25", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR26() As String
        Get
            Return Manager.GetString("R26", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR27() As String
        Get
            Return Manager.GetString("R27", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28() As String
        Get
            Return Manager.GetString("R28", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28800() As String
        Get
            Return Manager.GetString("R28800", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28801() As String
        Get
            Return Manager.GetString("R28801", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28802() As String
        Get
            Return Manager.GetString("R28802", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28803() As String
        Get
            Return Manager.GetString("R28803", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28804() As String
        Get
            Return Manager.GetString("R28804", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28805() As String
        Get
            Return Manager.GetString("R28805", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28806() As String
        Get
            Return Manager.GetString("R28806", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28807() As String
        Get
            Return Manager.GetString("R28807", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28808() As String
        Get
            Return Manager.GetString("R28808", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28809() As String
        Get
            Return Manager.GetString("R28809", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28810() As String
        Get
            Return Manager.GetString("R28810", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28811() As String
        Get
            Return Manager.GetString("R28811", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28812() As String
        Get
            Return Manager.GetString("R28812", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28813() As String
        Get
            Return Manager.GetString("R28813", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28814() As String
        Get
            Return Manager.GetString("R28814", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28815() As String
        Get
            Return Manager.GetString("R28815", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28816() As String
        Get
            Return Manager.GetString("R28816", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28817() As String
        Get
            Return Manager.GetString("R28817", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28818() As String
        Get
            Return Manager.GetString("R28818", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28819() As String
        Get
            Return Manager.GetString("R28819", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28820() As String
        Get
            Return Manager.GetString("R28820", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28821() As String
        Get
            Return Manager.GetString("R28821", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28822() As String
        Get
            Return Manager.GetString("R28822", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28823() As String
        Get
            Return Manager.GetString("R28823", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28824() As String
        Get
            Return Manager.GetString("R28824", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28825() As String
        Get
            Return Manager.GetString("R28825", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28826() As String
        Get
            Return Manager.GetString("R28826", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28827() As String
        Get
            Return Manager.GetString("R28827", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28828() As String
        Get
            Return Manager.GetString("R28828", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28829() As String
        Get
            Return Manager.GetString("R28829", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28830() As String
        Get
            Return Manager.GetString("R28830", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28831() As String
        Get
            Return Manager.GetString("R28831", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28832() As String
        Get
            Return Manager.GetString("R28832", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28833() As String
        Get
            Return Manager.GetString("R28833", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28834() As String
        Get
            Return Manager.GetString("R28834", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28835() As String
        Get
            Return Manager.GetString("R28835", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28836() As String
        Get
            Return Manager.GetString("R28836", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28837() As String
        Get
            Return Manager.GetString("R28837", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28838() As String
        Get
            Return Manager.GetString("R28838", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28839() As String
        Get
            Return Manager.GetString("R28839", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28840() As String
        Get
            Return Manager.GetString("R28840", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28841() As String
        Get
            Return Manager.GetString("R28841", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28842() As String
        Get
            Return Manager.GetString("R28842", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28843() As String
        Get
            Return Manager.GetString("R28843", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28844() As String
        Get
            Return Manager.GetString("R28844", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28845() As String
        Get
            Return Manager.GetString("R28845", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28846() As String
        Get
            Return Manager.GetString("R28846", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28847() As String
        Get
            Return Manager.GetString("R28847", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28848() As String
        Get
            Return Manager.GetString("R28848", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28849() As String
        Get
            Return Manager.GetString("R28849", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28850() As String
        Get
            Return Manager.GetString("R28850", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28851() As String
        Get
            Return Manager.GetString("R28851", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28852() As String
        Get
            Return Manager.GetString("R28852", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28853() As String
        Get
            Return Manager.GetString("R28853", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28854() As String
        Get
            Return Manager.GetString("R28854", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28855() As String
        Get
            Return Manager.GetString("R28855", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28856() As String
        Get
            Return Manager.GetString("R28856", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28857() As String
        Get
            Return Manager.GetString("R28857", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28858() As String
        Get
            Return Manager.GetString("R28858", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28859() As String
        Get
            Return Manager.GetString("R28859", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28860() As String
        Get
            Return Manager.GetString("R28860", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28861() As String
        Get
            Return Manager.GetString("R28861", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28862() As String
        Get
            Return Manager.GetString("R28862", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28863() As String
        Get
            Return Manager.GetString("R28863", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28864() As String
        Get
            Return Manager.GetString("R28864", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28865() As String
        Get
            Return Manager.GetString("R28865", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28866() As String
        Get
            Return Manager.GetString("R28866", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28867() As String
        Get
            Return Manager.GetString("R28867", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28868() As String
        Get
            Return Manager.GetString("R28868", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28869() As String
        Get
            Return Manager.GetString("R28869", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28870() As String
        Get
            Return Manager.GetString("R28870", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28871() As String
        Get
            Return Manager.GetString("R28871", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28872() As String
        Get
            Return Manager.GetString("R28872", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR28873() As String
        Get
            Return Manager.GetString("R28873", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR29() As String
        Get
            Return Manager.GetString("R29", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3() As String
        Get
            Return Manager.GetString("R3", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR30() As String
        Get
            Return Manager.GetString("R30", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31() As String
        Get
            Return Manager.GetString("R31", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3100() As String
        Get
            Return Manager.GetString("R3100", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3101() As String
        Get
            Return Manager.GetString("R3101", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3102() As String
        Get
            Return Manager.GetString("R3102", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3103() As String
        Get
            Return Manager.GetString("R3103", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3104() As String
        Get
            Return Manager.GetString("R3104", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3105() As String
        Get
            Return Manager.GetString("R3105", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3106() As String
        Get
            Return Manager.GetString("R3106", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3107() As String
        Get
            Return Manager.GetString("R3107", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3108() As String
        Get
            Return Manager.GetString("R3108", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3109() As String
        Get
            Return Manager.GetString("R3109", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3110() As String
        Get
            Return Manager.GetString("R3110", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31101() As String
        Get
            Return Manager.GetString("R31101", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31102() As String
        Get
            Return Manager.GetString("R31102", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31103() As String
        Get
            Return Manager.GetString("R31103", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31104() As String
        Get
            Return Manager.GetString("R31104", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR31105() As String
        Get
            Return Manager.GetString("R31105", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3111() As String
        Get
            Return Manager.GetString("R3111", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3112() As String
        Get
            Return Manager.GetString("R3112", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3113() As String
        Get
            Return Manager.GetString("R3113", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3114() As String
        Get
            Return Manager.GetString("R3114", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3115() As String
        Get
            Return Manager.GetString("R3115", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3116() As String
        Get
            Return Manager.GetString("R3116", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3117() As String
        Get
            Return Manager.GetString("R3117", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3118() As String
        Get
            Return Manager.GetString("R3118", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3119() As String
        Get
            Return Manager.GetString("R3119", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3120() As String
        Get
            Return Manager.GetString("R3120", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3121() As String
        Get
            Return Manager.GetString("R3121", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3122() As String
        Get
            Return Manager.GetString("R3122", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3123() As String
        Get
            Return Manager.GetString("R3123", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3124() As String
        Get
            Return Manager.GetString("R3124", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3125() As String
        Get
            Return Manager.GetString("R3125", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR3126() As String
        Get
            Return Manager.GetString("R3126", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR32() As String
        Get
            Return Manager.GetString("R32", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR33() As String
        Get
            Return Manager.GetString("R33", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR34() As String
        Get
            Return Manager.GetString("R34", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR35() As String
        Get
            Return Manager.GetString("R35", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR36() As String
        Get
            Return Manager.GetString("R36", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR37() As String
        Get
            Return Manager.GetString("R37", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR38() As String
        Get
            Return Manager.GetString("R38", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR39() As String
        Get
            Return Manager.GetString("R39", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR4() As String
        Get
            Return Manager.GetString("R4", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40() As String
        Get
            Return Manager.GetString("R40", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40700() As String
        Get
            Return Manager.GetString("R40700", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40701() As String
        Get
            Return Manager.GetString("R40701", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40702() As String
        Get
            Return Manager.GetString("R40702", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40703() As String
        Get
            Return Manager.GetString("R40703", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40704() As String
        Get
            Return Manager.GetString("R40704", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40705() As String
        Get
            Return Manager.GetString("R40705", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40706() As String
        Get
            Return Manager.GetString("R40706", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40707() As String
        Get
            Return Manager.GetString("R40707", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40708() As String
        Get
            Return Manager.GetString("R40708", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40709() As String
        Get
            Return Manager.GetString("R40709", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40710() As String
        Get
            Return Manager.GetString("R40710", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40711() As String
        Get
            Return Manager.GetString("R40711", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40712() As String
        Get
            Return Manager.GetString("R40712", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40713() As String
        Get
            Return Manager.GetString("R40713", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40714() As String
        Get
            Return Manager.GetString("R40714", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40715() As String
        Get
            Return Manager.GetString("R40715", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40716() As String
        Get
            Return Manager.GetString("R40716", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40717() As String
        Get
            Return Manager.GetString("R40717", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40718() As String
        Get
            Return Manager.GetString("R40718", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR40719() As String
        Get
            Return Manager.GetString("R40719", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR41() As String
        Get
            Return Manager.GetString("R41", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR42() As String
        Get
            Return Manager.GetString("R42", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR43() As String
        Get
            Return Manager.GetString("R43", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR44() As String
        Get
            Return Manager.GetString("R44", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR45() As String
        Get
            Return Manager.GetString("R45", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR46() As String
        Get
            Return Manager.GetString("R46", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR47() As String
        Get
            Return Manager.GetString("R47", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR48() As String
        Get
            Return Manager.GetString("R48", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR49() As String
        Get
            Return Manager.GetString("R49", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR5() As String
        Get
            Return Manager.GetString("R5", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR50() As String
        Get
            Return Manager.GetString("R50", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR51() As String
        Get
            Return Manager.GetString("R51", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR52() As String
        Get
            Return Manager.GetString("R52", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR53() As String
        Get
            Return Manager.GetString("R53", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR54() As String
        Get
            Return Manager.GetString("R54", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR55() As String
        Get
            Return Manager.GetString("R55", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR56() As String
        Get
            Return Manager.GetString("R56", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR57() As String
        Get
            Return Manager.GetString("R57", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR578() As String
        Get
            Return Manager.GetString("R578", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR58() As String
        Get
            Return Manager.GetString("R58", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR59() As String
        Get
            Return Manager.GetString("R59", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR6() As String
        Get
            Return Manager.GetString("R6", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR60() As String
        Get
            Return Manager.GetString("R60", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR600() As String
        Get
            Return Manager.GetString("R600", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR601() As String
        Get
            Return Manager.GetString("R601", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR602() As String
        Get
            Return Manager.GetString("R602", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR603() As String
        Get
            Return Manager.GetString("R603", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR61() As String
        Get
            Return Manager.GetString("R61", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR62() As String
        Get
            Return Manager.GetString("R62", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR63() As String
        Get
            Return Manager.GetString("R63", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR64() As String
        Get
            Return Manager.GetString("R64", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR65() As String
        Get
            Return Manager.GetString("R65", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR66() As String
        Get
            Return Manager.GetString("R66", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR661() As String
        Get
            Return Manager.GetString("R661", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR664() As String
        Get
            Return Manager.GetString("R664", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR665() As String
        Get
            Return Manager.GetString("R665", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR666() As String
        Get
            Return Manager.GetString("R666", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR667() As String
        Get
            Return Manager.GetString("R667", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR668() As String
        Get
            Return Manager.GetString("R668", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR669() As String
        Get
            Return Manager.GetString("R669", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR67() As String
        Get
            Return Manager.GetString("R67", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR670() As String
        Get
            Return Manager.GetString("R670", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR671() As String
        Get
            Return Manager.GetString("R671", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR672() As String
        Get
            Return Manager.GetString("R672", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR673() As String
        Get
            Return Manager.GetString("R673", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR674() As String
        Get
            Return Manager.GetString("R674", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR675() As String
        Get
            Return Manager.GetString("R675", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR676() As String
        Get
            Return Manager.GetString("R676", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR677() As String
        Get
            Return Manager.GetString("R677", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR678() As String
        Get
            Return Manager.GetString("R678", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR679() As String
        Get
            Return Manager.GetString("R679", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR68() As String
        Get
            Return Manager.GetString("R68", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR680() As String
        Get
            Return Manager.GetString("R680", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR681() As String
        Get
            Return Manager.GetString("R681", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR682() As String
        Get
            Return Manager.GetString("R682", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR683() As String
        Get
            Return Manager.GetString("R683", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR684() As String
        Get
            Return Manager.GetString("R684", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR685() As String
        Get
            Return Manager.GetString("R685", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR686() As String
        Get
            Return Manager.GetString("R686", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR687() As String
        Get
            Return Manager.GetString("R687", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR688() As String
        Get
            Return Manager.GetString("R688", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR689() As String
        Get
            Return Manager.GetString("R689", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR69() As String
        Get
            Return Manager.GetString("R69", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR690() As String
        Get
            Return Manager.GetString("R690", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR691() As String
        Get
            Return Manager.GetString("R691", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR692() As String
        Get
            Return Manager.GetString("R692", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR693() As String
        Get
            Return Manager.GetString("R693", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR694() As String
        Get
            Return Manager.GetString("R694", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR695() As String
        Get
            Return Manager.GetString("R695", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR696() As String
        Get
            Return Manager.GetString("R696", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR697() As String
        Get
            Return Manager.GetString("R697", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR7() As String
        Get
            Return Manager.GetString("R7", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR70() As String
        Get
            Return Manager.GetString("R70", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR71() As String
        Get
            Return Manager.GetString("R71", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR711() As String
        Get
            Return Manager.GetString("R711", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR712() As String
        Get
            Return Manager.GetString("R712", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR713() As String
        Get
            Return Manager.GetString("R713", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR72() As String
        Get
            Return Manager.GetString("R72", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR73() As String
        Get
            Return Manager.GetString("R73", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR74() As String
        Get
            Return Manager.GetString("R74", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR75() As String
        Get
            Return Manager.GetString("R75", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR8() As String
        Get
            Return Manager.GetString("R8", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR8302() As String
        Get
            Return Manager.GetString("R8302", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR9() As String
        Get
            Return Manager.GetString("R9", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR98() As String
        Get
            Return Manager.GetString("R98", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property TextR99() As String
        Get
            Return Manager.GetString("R99", resourceCulture)
        End Get
    End Property

    Friend Shared ReadOnly Property RecordsMoreRecordsMenuIcon24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("RecordsMoreRecordsMenu_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property RecordsMoreRecordsMenuIcon32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("RecordsMoreRecordsMenu_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property RedoIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("Redo_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property ReviewAllowUsersToEditRangesIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("ReviewAllowUsersToEditRanges_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property ServerConnectionIcon24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("ServerConnection_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property ServerConnectionIcon32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("ServerConnection_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableColumnsDeleteIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableColumnsDelete_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableColumnsInsertLeftExcelIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableColumnsInsertLeftExcel_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableDesignIcon24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableDesign_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableDesignIcon32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableDesign_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableInsertIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableInsert_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableOfContentsUpdateIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableOfContentsUpdate_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableRowsDeleteIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableRowsDelete_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property TableRowsInsertWordIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("TableRowsInsertWord_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property UndoIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("Undo_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property UnmergeCellsIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("UnmergeCells_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property WindowNewIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("WindowNew_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    Friend Shared ReadOnly Property WindowSaveWorkspaceIcon() As System.Drawing.Bitmap
        Get
            Dim obj As Object = Manager.GetObject("WindowSaveWorkspace_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property
End Class

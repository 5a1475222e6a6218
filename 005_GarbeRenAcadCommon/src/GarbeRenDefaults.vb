' Holds names shared across the add-in: palette titles, block and layer names with layer colors,
' names of named dictionaries and their xrecords, and keys for server settings. GetGarbeRenXML
' derives a garberen.xml path from the current AEC project. SaveAcadSetting and GetAcadSetting
' write and read string properties in a named subsection of the current AutoCAD user profile.
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors

Public Module GarbeRenDefaults

    Public GarbeRenAppId As String = "YOUR_APP_ID"

    Public OptionsPaletteName = "OPTIONS PALETTE"
    Public QuickSheetsPaletteName = "QUICK SHEETS"
    Public AutoDimBlocksPaletteName = "AUTO DIM BLOCKS"
    Public ServerPaletteName = "GARBEREN SERVER"

    ''' <summary>
    ''' This block name is the same string as OptionDatumLayerName.
    ''' </summary>
    Public DatumBlockName As String = "lspc-OptionDatum"

    ''' <summary>
    ''' There is one wall block name per single side; the corner names below combine front or back
    ''' with left or right.
    ''' </summary>
    Public AutoDim_Wall_F As String = "AutoDim_Wall_F"
    Public AutoDim_Wall_B As String = "AutoDim_Wall_B"
    Public AutoDim_Wall_L As String = "AutoDim_Wall_L"
    Public AutoDim_Wall_R As String = "AutoDim_Wall_R"

    Public AutoDim_Wall_FL As String = "AutoDim_Wall_FL"
    Public AutoDim_Wall_FR As String = "AutoDim_Wall_FR"
    Public AutoDim_Wall_BL As String = "AutoDim_Wall_BL"
    Public AutoDim_Wall_BR As String = "AutoDim_Wall_BR"

    ''' <summary>
    ''' Opening block names exist only for the four single sides, with no corner variants.
    ''' </summary>
    Public AutoDim_Opg_F As String = "AutoDim_Opg_F"
    Public AutoDim_Opg_B As String = "AutoDim_Opg_B"
    Public AutoDim_Opg_L As String = "AutoDim_Opg_L"
    Public AutoDim_Opg_R As String = "AutoDim_Opg_R"

    Public PolyOptLayerName As String = "lspc-PolyOption"
    Public OptionDatumLayerName As String = "lspc-OptionDatum"
    Public OptionLabelLayerName As String = "lspc-OptionLabel"
    Public OptionTitleLayerName As String = "lspc-OptionTitle"
    Public DontMirrorLayerName As String = "lspc-DontMirror"

    ''' <summary>
    ''' The colors are true RGB values, and the poly option and option label layers share the same
    ''' 0,191,255 value.
    ''' </summary>
    Public PolyOptLayerColor As Color = Color.FromRgb(0, 191, 255)
    Public OptionDatumLayerColor As Color = Color.FromRgb(255, 255, 0)
    Public OptionLabelLayerColor As Color = Color.FromRgb(0, 191, 255)
    Public OptionTitleLayerColor As Color = Color.FromRgb(255, 255, 255)
    Public DontMirrorLayerColor As Color = Color.FromRgb(255, 0, 0)
    ''' <summary>
    ''' Several dictionaries reuse the xrecord names Common and Condition, so an xrecord name
    ''' identifies its data only together with its dictionary name.
    ''' </summary>
    Public PolyOptDictName = "GarbeRen_PolyOpt"
    Public PolyOptCommonXrecName = "Common"
    Public PolyOptConditionXrecName = "Condition"
    Public ObjectOptDictName = "GarbeRen_ObjectOpt"
    Public ObjectOptXrecName = "ObjectOpt"
    Public LayerOptDictName = "GarbeRen_LayerOpt"
    Public LayerOptXrecName = "LayerOpt"
    Public DontMirrorDictName = "GarbeRen_DontMirror"
    Public AutoDimSettingsDictName = "GARBEREN_AUTODIMS"
    Public AutoDimSettingsXrecName = "Settings"
    Public LocationOptDictName = "GarbeRen_LocationOpt"
    Public LocationOptCommonXrecName = "Common"
    Public LocationOptConditionXrecName = "Condition"
    Public TextOptDictName = "GarbeRen_TextOpt"
    Public TextOptCommonXrecName = "Common"
    Public TextOptConditionXrecName = "Condition"
    Public PropertyOptDictName = "GarbeRen_PropertyOpt"
    Public PropertyOptCommonXrecName = "Common"
    Public PropertyOptConditionXrecName = "Condition"
    Public SolveBlockDictName = "GarbeRen_SolveBlock"
    Public PolyOptionLabelDictName = "GarbeRen_PolyOptionLabel"
    Public PolyOptionTitleDictName = "GarbeRen_PolyOptionTitle"
    Public ObjectOptionLabelDictName = "GarbeRen_ObjectOptionLabel"
    Public LocationOptionLabelDictName = "GarbeRen_LocationOptionLabel"
    Public PropertyOptionLabelDictName = "GarbeRen_PropertyOptionLabel"
    Public TextOptionLabelDictName = "GarbeRen_TextOptionLabel"
    Public RoofLineDictName = "GarbeRen_RoofLine"

    Public OldLayerDictName = "GarbeRen_OldLayer"


    ''' <summary>
    ''' Returns the path of garberen.xml in the folder that holds the current project file, or
    ''' Nothing when no project is current. The file is not checked for existence.
    ''' </summary>
    Public Function GetGarbeRenXML() As String
        Dim xPath As String = Nothing
        Dim xProjectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim currentDatabase As Database = HostApplicationServices.WorkingDatabase

        ' The path is built only when the project manager reports a current project, and that
        ' project's file name supplies the folder.
        If xProjectManager.HasCurrentProject Then
            Dim currentProject As Project = xProjectManager.OpenProject(OpenMode.ForRead, xProjectManager.CurrentProjectFileName.Path)
            ' FileInfo here only splits the path into its folder, and it does not require the file
            ' to exist.
            Dim xProjectFileInfo As IO.FileInfo = New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' For example, a project file at ...\Plan1\Plan1.apj gives ...\Plan1\garberen.xml.
            xPath = xProjectFileInfo.DirectoryName & "\garberen.xml"
        Else
            Return Nothing
        End If

        Return xPath

    End Function

    ''' <summary>
    ''' These are the section and property name strings for the server settings; they have the same
    ''' form as the sectName and propName arguments of the profile helpers below.
    ''' </summary>
    Public ServerSectionName As String = "GarbeRen Server Settings"
    Public DispatchQueueFolderSettingName As String = "DispatchQueueFolder"
    Public DefaultProjectSettingName As String = "DefaultProject"
    Public DefaultNotifyEmailAddressSettingName As String = "DefaultNotifyEmailAddress"
    Public DefaultJobLocationSettingName As String = "DefaultJobLocation"
    Public SourceDrawingCleanupSettingName As String = "SourceDrawingCleanup"
    Public EmailServerNameSettingName As String = "EmailServerName"
    Public EmailPortSettingName As String = "EmailPort"
    Public EmailAddressSettingName As String = "EmailAddress"
    Public EmailPasswordSettingName As String = "EmailPassword"
    Public EmailUseSSLSettingName As String = "EmailUseSSL"

    ''' <summary>
    ''' Opens the current user profile, then the subsection named sectName through CreateSubsection,
    ''' and writes propValue under propName. The Using blocks dispose both configuration sections
    ''' once the write is done.
    ''' </summary>
    Public Sub SaveAcadSetting(sectName As String, propName As String, propValue As String)
        Using profileIcs As IConfigurationSection = Autodesk.AutoCAD.ApplicationServices.Core.Application.UserConfigurationManager.OpenCurrentProfile()
            Using projectsIcs As IConfigurationSection = profileIcs.CreateSubsection(sectName)
                projectsIcs.WriteProperty(propName, propValue)
            End Using
        End Using
    End Sub
    Public Function GetAcadSetting(sectName As String, propName As String) As String
        ' The result stays empty when the section or property is missing, so callers cannot tell a
        ' missing setting from one saved as an empty string.
        Dim RetString As String = ""
        Using profileIcs As IConfigurationSection = Autodesk.AutoCAD.ApplicationServices.Core.Application.UserConfigurationManager.OpenCurrentProfile()

            ' OpenSubsection is reached only when the section exists. ReadProperty's second
            ' argument is the default it returns for an absent property.
            If profileIcs.ContainsSubsection(sectName) Then
                Using projectsIcs As IConfigurationSection = profileIcs.OpenSubsection(sectName)
                    ' DirectCast needs the stored value to be a String; any other type raises
                    ' InvalidCastException.
                    RetString = DirectCast(projectsIcs.ReadProperty(propName, ""), String)
                End Using
            End If
        End Using
        Return RetString

    End Function
End Module

Option Compare Text

Imports Autodesk.REX.Framework

Namespace Global.REX.Common

''' <summary> REX controller helper methods </summary>
Friend NotInheritable Class REXController

    ''' <summary> REX controller local common library </summary>
    Private Shared localCommon As IREXLocalCommon

    ''' <summary>
    ''' The class has no instances; it is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "** Public Methods"
    ''' <summary> Sets the REX run context </summary>
    ''' <param name="Context"> REX context </param>
    ''' <param name="Name"> Name </param>
    Public Shared Sub SetRunContext(ByRef Context As REXContext, ByVal Name As String)
        ' An existing entry is overwritten instead of being added a second time; the setters below
        ' follow the same update-or-add pattern.
        If Context.Extension.References.ContainsKey("REX_RunContext") Then
            Context.Extension.References("REX_RunContext") = Name
        Else
            Context.Extension.References.Add("REX_RunContext", Name)
        End If

    End Sub

    ''' <summary> Sets the REX API run context </summary>
    Public Shared Sub SetAPIRunContext(ByRef Context As REXContext)
        If Context.Extension.References.ContainsKey("REX_RunContext") Then
            Context.Extension.References("REX_RunContext") = Context.Product.Type.ToString()
        Else
            Context.Extension.References.Add("REX_RunContext", Context.Product.Type.ToString())
        End If

    End Sub
    ''' <summary> Gets the REX template path </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetTemplatePath(ByRef Context As REXContext) As String
        ' Returns an empty string when no template path has been set; DirectCast throws if the
        ' stored value is not a String.
        If Context.Extension.References.ContainsKey("REX_TemplatePath") Then
            Return DirectCast(Context.Extension.References("REX_TemplatePath"), String)
        End If

        Return ""
    End Function

    ''' <summary> Sets the REX parent </summary>
    ''' <param name="Context">      REX context </param>
    ''' <param name="ParentWindow"> Parent window </param>
    Public Shared Sub SetParent(ByVal Context As REXContext, ByVal ParentWindow As Object)
        ' Both SetParent overloads write the same REX_Parent key, so the last call wins and the
        ' stored value may be either an Object or an IntPtr.
        If Context.Extension.References.ContainsKey("REX_Parent") Then
            Context.Extension.References("REX_Parent") = ParentWindow
        Else
            Context.Extension.References.Add("REX_Parent", ParentWindow)
        End If
    End Sub

    ''' <summary> Sets the REX parent current </summary>
    ''' <param name="Context">      REX context </param>
    ''' <param name="ParentWindow"> Parent window </param>
    Public Shared Sub SetParentCurrent(ByVal Context As REXContext, ByVal ParentWindow As Object)
        ' This key is shared with the IntPtr overload below; the last call decides the stored
        ' type.
        If Context.Extension.References.ContainsKey("REX_ParentCurrent") Then
            Context.Extension.References("REX_ParentCurrent") = ParentWindow
        Else
            Context.Extension.References.Add("REX_ParentCurrent", ParentWindow)
        End If
    End Sub

    ''' <summary> Sets the REX parent </summary>
    ''' <param name="Context">      REX context </param>
    ''' <param name="ParentWindow"> Parent window </param>
    Public Shared Sub SetParent(ByVal Context As REXContext, ByVal ParentWindow As IntPtr)
        If Context.Extension.References.ContainsKey("REX_Parent") Then
            Context.Extension.References("REX_Parent") = ParentWindow
        Else
            Context.Extension.References.Add("REX_Parent", ParentWindow)
        End If
    End Sub

    ''' <summary> Sets the REX parent current </summary>
    ''' <param name="Context">      REX context </param>
    ''' <param name="ParentWindow"> Parent window </param>
    Public Shared Sub SetParentCurrent(ByVal Context As REXContext, ByVal ParentWindow As IntPtr)
        If Context.Extension.References.ContainsKey("REX_ParentCurrent") Then
            Context.Extension.References("REX_ParentCurrent") = ParentWindow
        Else
            Context.Extension.References.Add("REX_ParentCurrent", ParentWindow)
        End If
    End Sub

    ''' <summary> Sets the REX template path </summary>
    ''' <param name="Context">      REX context </param>
    ''' <param name="TemplatePath"> Template path </param>
    Public Shared Sub SetTemplatePath(ByRef Context As REXContext, ByVal TemplatePath As String)
        If Context.Extension.References.ContainsKey("REX_TemplatePath") Then
            Context.Extension.References("REX_TemplatePath") = TemplatePath
        Else
            Context.Extension.References.Add("REX_TemplatePath", TemplatePath)
        End If
    End Sub

    ''' <summary> Gets the REX product name </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductName(ByRef Context As REXContext) As String
        Dim ProductName As String = ""
        ' A missing or empty entry falls back to the interface type name, so the result is never
        ' empty. Nothing also compares equal to "" here.
        If Context.Product.Data.ContainsKey("REX_ProductName") Then
            ProductName = Context.Product.Data("REX_ProductName")
        End If

        If ProductName = "" Then
            ProductName = Context.Product.Type.ToString()
        End If

        Return ProductName
    End Function

    ''' <summary> Sets the REX product name </summary>
    ''' <param name="Context">     REX context </param>
    ''' <param name="ProductName"> Product name </param>
    Public Shared Sub SetProductName(ByRef Context As REXContext, ByVal ProductName As String)
        If Context.Product.Data.ContainsKey("REX_ProductName") Then
            Context.Product.Data("REX_ProductName") = ProductName
        Else
            Context.Product.Data.Add("REX_ProductName", ProductName)
        End If
    End Sub

    ''' <summary> Gets the REX product sub name </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductSubName(ByRef Context As REXContext) As String
        If Context.Product.Data.ContainsKey("REX_ProductSubName") Then
            Return Context.Product.Data("REX_ProductSubName")
        End If

        Return ""
    End Function

    ''' <summary> Sets the REX product subname </summary>
    ''' <param name="Context">        REX context </param>
    ''' <param name="ProductSubName"> Product sub name </param>
    Public Shared Sub SetProductSubName(ByRef Context As REXContext, ByVal ProductSubName As String)
        If Context.Product.Data.ContainsKey("REX_ProductSubName") Then
            Context.Product.Data("REX_ProductSubName") = ProductSubName
        Else
            Context.Product.Data.Add("REX_ProductSubName", ProductSubName)
        End If
    End Sub

    ''' <summary> Gets the REX product sub name default </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductSubNameDefault(ByRef Context As REXContext) As String
        If Context.Product.Data.ContainsKey("REX_ProductSubNameDefault") Then
            Return Context.Product.Data("REX_ProductSubNameDefault")
        End If

        Return ""
    End Function

    ''' <summary> Sets the REX product subname default </summary>
    ''' <param name="Context">               REX context </param>
    ''' <param name="ProductSubNameDefault"> Product sub name default </param>
    Public Shared Sub SetProductSubNameDefault(ByRef Context As REXContext, ByVal ProductSubNameDefault As String)
        If Context.Product.Data.ContainsKey("REX_ProductSubNameDefault") Then
            Context.Product.Data("REX_ProductSubNameDefault") = ProductSubNameDefault
        Else
            Context.Product.Data.Add("REX_ProductSubNameDefault", ProductSubNameDefault)
        End If
    End Sub

    ''' <summary> Gets the REX version name </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductVersionName(ByRef Context As REXContext) As String
        Return Context.Product.VersionName
    End Function

    ''' <summary> Sets the REX version name </summary>
    ''' <param name="Context">            REX context </param>
    ''' <param name="ProductVersionName"> Product version name </param>
    Public Shared Sub SetProductVersionName(ByRef Context As REXContext, ByVal ProductVersionName As String)
        Context.Product.VersionName = ProductVersionName
    End Sub

    ''' <summary> Gets the REX product version </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductVersion(ByRef Context As REXContext) As String
        If Context.Product.Data.ContainsKey("ProductVersion") Then
            Return Context.Product.Data("ProductVersion")
        End If

        Return ""
    End Function

    ''' <summary> Sets the REX product version </summary>
    ''' <param name="Context">        REX context </param>
    ''' <param name="ProductVersion"> Product version </param>
    Public Shared Sub SetProductVersion(ByRef Context As REXContext, ByVal ProductVersion As String)
        If Context.Product.Data.ContainsKey("ProductVersion") Then
            Context.Product.Data("ProductVersion") = ProductVersion
        Else
            Context.Product.Data.Add("ProductVersion", ProductVersion)
        End If
    End Sub

    ''' <summary> Gets the URL of the local or web site </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductURL(ByRef Context As REXContext) As String
        Return GetProductData(Context, "REX_URL")
    End Function

    ''' <summary> Sets the product URL </summary>
    ''' <param name="Context"> REX context </param>
    ''' <param name="URL">     New product URL </param>
    Public Shared Sub SetProductURL(ByRef Context As REXContext, ByVal URL As String)
        SetProductData(Context, "REX_URL", URL)
    End Sub

    ''' <summary> Gets the URL of the feedback site </summary>
    ''' <param name="Context"> REX context </param>
    ''' <returns></returns>
    Public Shared Function GetProductFeedbackURL(ByRef Context As REXContext) As String
        Return GetProductData(Context, "REX_FeedbackURL")
    End Function

    ''' <summary> Sets the product feedback URL </summary>
    ''' <param name="Context"> REX context </param>
    ''' <param name="URL">     New feedback URL </param>
    Public Shared Sub SetProductFeedbackURL(ByRef Context As REXContext, ByVal URL As String)
        SetProductData(Context, "REX_FeedbackURL", URL)
    End Sub

    ''' <summary> Gets the global product information </summary>
    ''' <param name="Context">  REX context </param>
    ''' <param name="DataName"> Data name </param>
    ''' <returns></returns>
    Public Shared Function GetProductData(ByRef Context As REXContext, ByVal DataName As String) As String
        Dim ProductName As String = GetProductName(Context)
        Dim ProductSubName As String = GetProductSubName(Context)
        Dim ProductData As String = ""
        Dim DataNames As New List(Of String)

        ' The default sub name is used only for lookup; SetProductData does not apply it.
        If ProductSubName = "" AndAlso Context.Product.Data.ContainsKey("REX_ProductSubNameDefault") Then
            ProductSubName = Context.Product.Data("REX_ProductSubNameDefault")
        End If

        ' Keys run from most to least specific. For example, DataName REX_URL with product Robot
        ' and sub name Structure tries REX_URL.Structure, then REX_URL.Robot.Structure, then
        ' REX_URL.Robot, then REX_URL.
        If ProductSubName <> "" Then
            DataNames.Add(DataName & "." & ProductSubName)

            If ProductName <> "" Then
                DataNames.Add(DataName & "." & ProductName & "." & ProductSubName)
            End If
        End If

        If ProductName <> "" Then
            DataNames.Add(DataName & "." & ProductName)
        End If
        DataNames.Add(DataName)

        ' The first non-empty value wins, and an empty value counts as unset.
        For Each Key As String In DataNames
            If Context.Product.Data.ContainsKey(Key) Then
                ProductData = Context.Product.Data(Key)
            End If

            If Not String.IsNullOrEmpty(ProductData) Then
                Exit For
            End If
        Next

        Return ProductData
    End Function

    ''' <summary> Sets the global product information </summary>
    ''' <param name="Context">   REX context </param>
    ''' <param name="DataName">  Data name </param>
    ''' <param name="DataValue"> Data value </param>
    Public Shared Sub SetProductData(ByRef Context As REXContext, ByVal DataName As String, ByVal DataValue As String)
        ' Writes to DataName.ProductName.SubName, leaving out empty parts. The default sub name is
        ' not applied here. When the sub name is empty and a default exists, GetProductData checks
        ' the default-suffixed keys first, and a non-empty value there hides the one stored here.
        Dim ProductName As String = GetProductName(Context)
        Dim ProductSubName As String = GetProductSubName(Context)

        If ProductName <> "" Then
            DataName &= "." & ProductName
        End If

        If ProductSubName <> "" Then
            DataName &= "." & ProductSubName
        End If

        If Context.Product.Data.ContainsKey(DataName) Then
            Context.Product.Data(DataName) = DataValue
        Else
            Context.Product.Data.Add(DataName, DataValue)
        End If

    End Sub

    ''' <summary> Gets the bitmap full path </summary>
    ''' <param name="Context">  REX context </param>
    ''' <param name="Env">      REX environment </param>
    ''' <param name="IntType">  Interface type </param>
    ''' <param name="Small">    True if a small bitmap is desired, false if a large one is desired </param>
    ''' <returns></returns>
    Public Shared Function GetProductBitmapFullPath(ByVal Context As REXContext, ByVal Env As REXEnvironment, ByVal IntType As REXInterfaceType, ByVal Small As Boolean) As String
        Dim Ctx As REXContext

        ' A different concrete interface type gets its own context loaded through Env, so the
        ' bitmap entry comes from that product's data. Program and Null use the caller's context.
        If (Context.Product.Type <> IntType AndAlso IntType <> REXInterfaceType.Program AndAlso IntType <> REXInterfaceType.Null) Then
            Ctx = New REXContext
            Ctx.Product.Type = IntType
            Env.LoadProduct(Ctx)
        Else
            Ctx = Context
        End If

        Dim Bitmap As String = GetProductData(Ctx, If(Small, "REX_Bitmap_16", "REX_Bitmap_32"))

        If Not String.IsNullOrEmpty(Bitmap) Then
            ' The stored bitmap name is resolved against the ProgramExtension folder of the
            ' product whose data supplied it.
            Dim FullPath As String = IO.Path.Combine(Env.GetPath(REXEnvironment.PathType.ProgramExtension, Ctx.Product.Type.ToString()), Bitmap)

            If IO.File.Exists(FullPath) Then
                Return FullPath
            End If
        End If
        ' Returns Nothing when no bitmap entry is set or the file does not exist.
        Return Nothing
    End Function

    ''' <summary> Gets the bitmap full path </summary>
    ''' <param name="Context">  REX context </param>
    ''' <param name="Env">      REX environment </param>
    ''' <param name="Small">    True if a small bitmap is desired, false if a large one is desired </param>
    ''' <returns></returns>
    Public Shared Function GetProductBitmapFullPath(ByVal Context As REXContext, ByVal Env As REXEnvironment, ByVal Small As Boolean) As String
        Return GetProductBitmapFullPath(Context, Env, Context.Product.Type, Small)
    End Function

#Region "** Global functions for interface classes"

    ''' <summary> Queries the Robot Structural Analysis product for access to its API interface object. </summary>
    ''' <param name="App"> Application to query for API object. </param>
    ''' <returns>
    ''' Returns reference to the Application's API interface object.
    ''' </returns>
    Public Shared Function QueryAPIObject(ByVal App As IREXApplication2) As Object
        ' Every exception is swallowed, so Nothing covers a missing application, a failed command
        ' and an absent API interface alike.
        Try
            If App Is Nothing Then Return Nothing

            Dim APIInterface As Object = App.Command(New REXCommand(REXCommandType.QueryInterface, "APIInterface"))
            If APIInterface IsNot Nothing Then Return APIInterface
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary> Runs a command. </summary>
    ''' <param name="App"> Application that will run the commands. </param>
    ''' <returns>
    ''' Command status.
    ''' Null means command is not supported by the interface.
    ''' False means command failed.
    ''' True means command succeeded.
    ''' </returns>
    Public Shared Function CommandRun(ByVal App As IREXApplication2) As Object
        ' An exception also yields Nothing, the same value that marks an unsupported command.
        Try
            If App Is Nothing Then Return Nothing
            Return App.Command(New REXCommand(REXCommandType.Run))
        Catch
        End Try

        Return Nothing
    End Function

#End Region

    ''' <summary> Gets the REX local common library </summary>
    ''' <param name="context"></param>
    ''' <returns></returns>
    Public Shared Function GetREXLocalCommon(ByRef context As REXContext) As IREXLocalCommon
        ' The library is cached in a shared field, so the version name of the first context that
        ' resolves it applies to every later call. A failed resolution leaves the field Nothing,
        ' and the next call tries again.
        If localCommon Is Nothing Then
            Try
                Dim VersionName As String = GetProductVersionName(context)
                localCommon = CType(REXAssemblies.Resolve(Nothing, New ResolveEventArgs("REX.Foundation, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null"), VersionName, Reflection.Assembly.GetExecutingAssembly()).CreateInstance("REX.Common.REXLocalCommon"),
                    IREXLocalCommon)
            Catch
            End Try

        End If

        Return localCommon
    End Function


#End Region

End Class


''' <summary>
''' Builds a REX context for running inside Revit. Each instance builds its context once and then
''' returns that same context.
''' </summary>
Public Class REXRevitContext

#Region "** Common REX environment variable"
    Private contextRef As REXContext
#End Region

#Region "** Interface Methods"

    Public Shared Function Create(ByVal application As Autodesk.Revit.ApplicationServices.Application) As REXContext
        ' A new instance is made for every call, so each Create builds a fresh context.
        Return New REXRevitContext().Get(application)
    End Function

    Public Function [Get]() As REXContext

        ' Returns Nothing until one of the context-building Get overloads has run.
        Return contextRef
    End Function

    Public Function MapLanguageToCultureInfoName(ByVal language As Autodesk.Revit.ApplicationServices.LanguageType) As String

        ' First check the registry to see if there's a forced language set
        Dim forcedCultureInfoName As String
        ' A non-empty string under ForceLanguage overrides the Revit language; a missing,
        ' non-string or empty value is ignored.
        If REXEnvironment.Current IsNot Nothing Then
            Dim forcedObject As Object = REXEnvironment.Current.GetRegistryData("ForceLanguage")
            If forcedObject IsNot Nothing Then
                forcedCultureInfoName = TryCast(forcedObject, String)
                If Not String.IsNullOrEmpty(forcedCultureInfoName) Then
                    Return forcedCultureInfoName
                End If
            End If
        End If

        'By default get en-US
        Dim CultureInfoName As String = "en-US"

        ' Languages not listed here map to en-US.
        Select Case language
            Case Autodesk.Revit.ApplicationServices.LanguageType.German
                CultureInfoName = "de-DE"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Spanish
                CultureInfoName = "es-ES"
            Case Autodesk.Revit.ApplicationServices.LanguageType.French
                CultureInfoName = "fr-FR"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Italian
                CultureInfoName = "it-IT"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Dutch
                CultureInfoName = "nl-NL"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified
                CultureInfoName = "zh-CN"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Traditional
                CultureInfoName = "zh-TW"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Japanese
                CultureInfoName = "ja-JP"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Korean
                CultureInfoName = "ko-KR"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Russian
                CultureInfoName = "ru-RU"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Czech
                CultureInfoName = "cs-CZ"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Polish
                CultureInfoName = "pl-PL"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Hungarian
                CultureInfoName = "hu-HU"
            Case Autodesk.Revit.ApplicationServices.LanguageType.Brazilian_Portuguese
                CultureInfoName = "pt-BR"
        End Select


        Return CultureInfoName
    End Function

    Public Function [Get](ByVal application As Autodesk.Revit.ApplicationServices.Application) As REXContext
        ' ExternalCommandData is created without running its constructor. Only the application and
        ' an empty journal are filled in, and every other field keeps its zero default.
        Dim cmdData As Autodesk.Revit.UI.ExternalCommandData = CType(System.Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Autodesk.Revit.UI.ExternalCommandData)), Autodesk.Revit.UI.ExternalCommandData)
        cmdData.Application = New Autodesk.Revit.UI.UIApplication(application)
        cmdData.JournalData = New Dictionary(Of String, String)()
        Dim message As String = Nothing

        ' The major version of the REX framework assembly serves as the REX version name; no
        ' element set is passed.
        Return [Get](GetType(REXContext).Assembly.GetName().Version.Major.ToString(), application.VersionName, application.Language, cmdData, message, Nothing)
    End Function

    Public Function [Get](ByVal VersionName As String, ByVal RevitVersionName As String, ByVal language As Autodesk.Revit.ApplicationServices.LanguageType, ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As REXContext
        ' Once the context is built, it is returned as is, and all arguments of later calls are
        ' ignored.
        If contextRef IsNot Nothing Then Return contextRef

        contextRef = New REXContext()

        contextRef.Control.Mode = REXMode.Standalone
        contextRef.Control.ControlMode = REXControlMode.Full
        contextRef.Control.EngineVersion = VersionName

        contextRef.Product.Type = REXInterfaceType.Environment
        contextRef.Product.VersionName = VersionName

        ' Stores this assembly's version as major.minor, without build or revision.
        REXController.SetProductVersion(contextRef, CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major) & "." & CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor))
        ' The sub name is empty when the Revit version name contains no known discipline; lookups
        ' then fall back to the Structure default set next.
        REXController.SetProductSubName(contextRef, Revit.Support.Identification.GetRevitSubName(RevitVersionName))
        REXController.SetProductSubNameDefault(contextRef, "Structure")

        Dim CultureInfoName As String = "en-US"
        ' The language of the command's application takes precedence over the language argument.
        If commandData IsNot Nothing AndAlso commandData.Application IsNot Nothing Then
            CultureInfoName = MapLanguageToCultureInfoName(commandData.Application.Application.Language)
        Else
            CultureInfoName = MapLanguageToCultureInfoName(language)
        End If
        ' These cultures always fall back to en-US, whatever resources exist. Option Compare Text
        ' makes the comparison case-insensitive.
        If CultureInfoName = "es-ES" OrElse CultureInfoName = "cs-CZ" OrElse CultureInfoName = "ko-KR" OrElse CultureInfoName = "zh-TW" OrElse CultureInfoName = "it-IT" Then
            CultureInfoName = "en-US"
        End If

        Dim Env As New REXEnvironment(VersionName)

        ' Any other culture also falls back to en-US when Dat has no folder for it under the
        ' product type name, for example Dat\Environment\de-DE.
        If Not System.IO.Directory.Exists(System.IO.Path.Combine(System.IO.Path.Combine(Env.GetPath(REXEnvironment.PathType.Dat), contextRef.Product.Type.ToString()), CultureInfoName)) Then
            CultureInfoName = "en-US"
        End If

        contextRef.Control.Language = Autodesk.Common.AResourcesControl.Manager.GetLanguage(CultureInfoName)
        contextRef.Control.CultureInfoName = CultureInfoName
        ' The language, the culture name and the environment culture are all set from the final
        ' name, so they agree when LoadEngine runs.
        Env.SetCultureInfo(CultureInfoName)

        Env.LoadEngine(contextRef)

        ' These keys are added without a check because the context was just created, and the early
        ' return above stops a second build on this instance.
        contextRef.Product.Objects.Add("ExternalCommandData", commandData)
        contextRef.Product.Objects.Add("Elements", elements)

        contextRef.Product.Data.Add("Message", message)

        If commandData IsNot Nothing Then
            ' Any display unit other than metric selects US imperial structural units, and so does
            ' missing command data.
            If commandData.Application.ActiveUIDocument.Document.DisplayUnitSystem = Autodesk.Revit.DB.DisplayUnit.METRIC Then
                contextRef.Control.UnitsSystem = REXUnitsSystemType.Metric
            Else
                contextRef.Control.UnitsSystem = REXUnitsSystemType.ImperialUSStructural
            End If
        Else
            contextRef.Control.UnitsSystem = REXUnitsSystemType.ImperialUSStructural
        End If

        ' Engine units are copied from the control setting, so this line must follow the choice
        ' above.
        contextRef.Engine.Units.UnitsSystem = contextRef.Control.UnitsSystem

        Return contextRef
    End Function

#End Region

End Class

End Namespace


Namespace Global.REX.Common.Revit.Support

Class Identification

    Public Shared Function GetRevitSubName(ByVal RevitApp As Autodesk.Revit.ApplicationServices.Application) As String
        Return GetRevitSubName(RevitApp.VersionName)
    End Function

    ''' <summary> Evaluates Revit_SubName based on the passed version string. </summary>
    ''' <param name="VersionName"> Version name. </param>
    ''' <returns>
    ''' Returns Revit product family (Structural/MEP/Architecture).
    ''' </returns>
    Public Shared Function GetRevitSubName(ByVal VersionName As String) As String
        ' Matching is case-insensitive and runs in the order Structure, Architecture, MEP. The
        ' first match wins, and an empty string means none matched.
        Dim revitDisciplineFromVersion = VersionName.ToLower()

        If revitDisciplineFromVersion.Contains("Structure".ToLower()) Then
            Return "Structure"
        ElseIf revitDisciplineFromVersion.Contains("Architecture".ToLower()) Then
            Return "Architecture"
        ElseIf revitDisciplineFromVersion.Contains("MEP".ToLower()) Then
            Return "MEP"
        End If

        Return ""
    End Function

End Class

End Namespace


Namespace Global.REX.Common

''' <summary>
''' Builds a REX context for running against Robot. Like the Revit variant, each instance builds its
''' context only once.
''' </summary>
Public Class REXRobotContext

#Region "** Common REX environment variable"
    Private contextRef As REXContext
#End Region

#Region "** Interface Methods"

    Public Shared Function Create(ByVal application As RobotOM.RobotApplication) As REXContext
        Return New REXRobotContext().Get(application)
    End Function

    Public Function [Get]() As REXContext

        Return contextRef

    End Function

    Public Function [Get](ByVal Application As RobotOM.RobotApplication) As REXContext
        If contextRef IsNot Nothing Then Return contextRef

        contextRef = New REXContext()

        contextRef.Control.Mode = REXMode.Standalone
        contextRef.Control.ControlMode = REXControlMode.Full
        ' The major version of the REX framework assembly becomes the engine version and is reused
        ' below as the product version name.
        contextRef.Control.EngineVersion = contextRef.GetType().Assembly.GetName().Version.Major.ToString()

        ' Without a Robot application, the language, culture name, parent window and units are not
        ' set here.
        If Application IsNot Nothing Then
            contextRef.Control.Language = Application.Preferences.GetLanguage(RobotOM.IRobotLanguage.I_L_ENGLISH)
            contextRef.Control.CultureInfoName = Autodesk.Common.AResourcesControl.Manager.GetCultureInfoName(contextRef.Control.Language)
        End If


        contextRef.Product.Type = REXInterfaceType.Robot
        contextRef.Product.VersionName = contextRef.Control.EngineVersion

        REXController.SetProductVersion(contextRef, CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major) & "." & CStr(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor))
        ' With both sub names empty, GetProductData tries only DataName.ProductName and then
        ' DataName.
        REXController.SetProductSubName(contextRef, "")
        REXController.SetProductSubNameDefault(contextRef, "")

        Call New REXEnvironment().LoadEngine(contextRef)

        contextRef.Product.Objects.Add("RobotApplication", Application)

        If Application IsNot Nothing Then
            ' The parent window goes into Control.References, not the Extension.References that
            ' REXController.SetParent writes.
            If contextRef.Control.References.ContainsKey("REX_Parent") Then
                contextRef.Control.References("REX_Parent") = CType(Application.Window.Handle, IntPtr)
            Else
                contextRef.Control.References.Add("REX_Parent", CType(Application.Window.Handle, IntPtr))
            End If

            If Application.Project.Preferences.Units.UseMetricAsDefault Then
                contextRef.Control.UnitsSystem = REXUnitsSystemType.ImperialUSStructural
            Else
                contextRef.Control.UnitsSystem = REXUnitsSystemType.Metric
            End If
        End If

        Return contextRef
    End Function

#End Region

End Class


''' <summary>
''' Version repeats Major, Minor, Patch and Compilation joined by dots, so change them together.
''' </summary>
Public Class REXFileProperties

    ''' <summary> Product "Major" version number. </summary>
    Public Const Major As String = "2027"

    ''' <summary> Product "Minor" version number. </summary>
    Public Const Minor As String = "0"

    ''' <summary> Product "Patch" version number. </summary>
    Public Const Patch As String = "0"

    ''' <summary> Product "Build" version number. </summary>
    Public Const Compilation As String = "5402"

    ''' <summary> Product file "Version" number. </summary>
    Public Const Version As String = "2027.0.0.5402"

    ''' <summary> Company name. </summary>
    Public Const Company As String = "Example Corp."

    ''' <summary> "Copyright" statement. </summary>
    Public Const Copyright As String = "© 2026 Example Corp. All rights reserved."

    ''' <summary> "Trademark" of the product. </summary>
    Public Const Trademark As String = "Example Corp."

End Class

End Namespace

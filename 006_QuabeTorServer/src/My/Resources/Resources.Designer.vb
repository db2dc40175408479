Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class BaseResources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("QuabeTor.Server.BaseResources", GetType(BaseResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to #r &quot;System.Runtime&quot;¬
        '''#r &quot;System.IO&quot;¬
        '''#r &quot;System.Xml&quot;¬
        '''#r &quot;System.Text.Encoding.Extensions&quot;¬
        '''#r &quot;System.Net&quot;¬
        '''#r &quot;System.Net.Http&quot;¬
        '''#r &quot;System.Xml.ReaderWriter&quot;¬
        '''#r &quot;System.Windows.Forms&quot;¬
        '''#r &quot;Aspose.Cells&quot;¬
        '''¬
        '''#r &quot;%ProgramFiles(x86)%\Common Files\System\ado\msado28.tlb&quot;¬
        '''¬
        '''Imports System¬
        '''Imports System.Data¬
        '''Imports System.IO¬
        '''Imports System.Data.SQLite¬
        '''Imports System.Runtime.InteropServices.oleDb¬
        '''Imports ADODB¬
        '''Imports A [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Code_Expression_vb() As String
            Get
                Return ResourceManager.GetString("Code_Expression_vb", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property Image_512_ChartReportElementPlaceholder() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Image_512_ChartReportElementPlaceholder", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property Image_ReportDocumentThumbnail_Csv_100() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Image_ReportDocumentThumbnail_Csv_100", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property Image_ReportDocumentThumbnail_Xml_100() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Image_ReportDocumentThumbnail_Xml_100", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend Shared ReadOnly Property License_AsposeTotal_lic() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("License_AsposeTotal_lic", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor German language localization dictionary file format version 3.0.3.0.0.¬
        '''  Nature: Localization dictionary file.¬
        '''  Remarks: Allows localizing the QuabeTor application to a specific language.¬
        '''--&gt;¬
        '''&lt;Localization_Dictionary&gt;¬
        '''  &lt;Language_ISO_Code&gt;de&lt;/Language_ISO_Code&gt;¬
        '''  &lt;Application&gt;3.0.0.0&lt;/Application&gt;¬
        '''  &lt;Formatter&gt;3.0.0.0&lt;/Formatter&gt;¬
        '''  &lt;Installer&gt;3.0.0.0&lt;/Installer&gt;¬
        '''  &lt;Server&gt;3.0.0.0&lt;/Server&gt;¬
        '''&lt;/Localization_Dictionary&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Localization_Dictionary_de_xml() As String
            Get
                Return ResourceManager.GetString("Localization_Dictionary_de_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor English language localization dictionary file format version 3.0.3.0.0.¬
        '''  Nature: Localization dictionary file.¬
        '''  Remarks: Allows localizing the QuabeTor application to a specific language.¬
        '''--&gt;¬
        '''&lt;Localization_Dictionary&gt;¬
        '''  &lt;Language_ISO_Code&gt;en&lt;/Language_ISO_Code&gt;¬
        '''  &lt;Application&gt;3.0.0.0&lt;/Application&gt;¬
        '''  &lt;Formatter&gt;3.0.0.0&lt;/Formatter&gt;¬
        '''  &lt;Installer&gt;3.0.0.0&lt;/Installer&gt;¬
        '''  &lt;Server&gt;3.0.0.0&lt;/Server&gt;¬
        '''&lt;/Localization_Dictionary&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Localization_Dictionary_en_xml() As String
            Get
                Return ResourceManager.GetString("Localization_Dictionary_en_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ¬
        ''' &lt;#@TimeStamp:2017-10-20T21:46:14.9453668Z #&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Meta_Timestamp_txt() As String
            Get
                Return ResourceManager.GetString("Meta_Timestamp_txt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Server model format version 3.0.0.3.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.0.0.3.1.01.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.0.0.3.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3000003100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3000003100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Server model format version 3.0.0.4.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.0.0.4.1.00.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.0.0.4.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders&gt;¬
        '''    &lt;RepositoryUpgrader&gt;¬
        '''      &lt;TypeName&gt;QuabeTor.Server.Versioning.Upgraders.Version3000004100RepositoryUpgrader&lt;/TypeName&gt;¬
        '''      &lt;Queries&gt;¬
        '''        &lt;Query&gt;01_sql&lt;/Query&gt;¬
        '''      &lt;/Queries&gt;¬
        '''    &lt;/RepositoryUpgrader&gt;¬
        '''  &lt;/RepositoryUpgraders&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3000004100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3000004100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Server model format version 3.0.0.5.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.0.0.5.1.00.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.0.0.5.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders&gt;¬
        '''    &lt;RepositoryUpgrader&gt;¬
        '''      &lt;TypeName&gt;QuabeTor.Server.Versioning.Upgraders.Version3000005100RepositoryUpgrader&lt;/TypeName&gt;¬
        '''      &lt;Queries&gt;¬
        '''        &lt;Query&gt;01_sql&lt;/Query&gt;¬
        '''      &lt;/Queries&gt;¬
        '''    &lt;/RepositoryUpgrader&gt;¬
        '''  &lt;/RepositoryUpgraders&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3000005100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3000005100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.0.0.4.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.1.0.0.1.01.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.1.0.0.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders&gt;¬
        '''    &lt;RepositoryUpgrader&gt;¬
        '''      &lt;TypeName&gt;QuabeTor.Server.Versioning.Upgraders.Version3001000100RepositoryUpgrader&lt;/TypeName&gt;¬
        '''      &lt;Queries&gt;¬
        '''        &lt;Query&gt;01_sql&lt;/Query&gt;¬
        '''        &lt;Query&gt;02_sql&lt;/Query&gt;¬
        '''      &lt;/Queries&gt;¬
        '''    &lt;/RepositoryUpgrader&gt;¬
        '''  &lt;/RepositoryUpgraders&gt;¬
        '''&lt;/S [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3001000100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3001000100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.1.0.1.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.1.0.1.1.00.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.1.0.1.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3001001100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3001001100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.2.0.0.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.2.0.0.1.01.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.2.0.0.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3002000100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3002000100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.2.0.0.1.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.2.0.0.1.1.00.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.2.0.0.1.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3002001100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3002001100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.3.0.0.1.00.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.2.0.0.1.01.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.3.0.0.1.00&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3003000100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3003000100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;¬
        '''&lt;!--¬
        '''  Title: QuabeTor Formatter model format version 3.3.0.0.1.01.¬
        '''  Nature: Resource file.¬
        '''  Remarks: Contains the information about the datamodel version 3.2.0.0.1.1.01.¬
        '''--&gt;¬
        '''&lt;Server_Model&gt;¬
        '''  &lt;FormatVersion&gt;3.3.0.0.1.01&lt;/FormatVersion&gt;¬
        '''  &lt;RepositoryUpgraders /&gt;¬
        '''&lt;/Server_Model&gt;.
        '''</summary>
        Friend Shared ReadOnly Property Model_Version3003001100_xml() As String
            Get
                Return ResourceManager.GetString("Model_Version3003001100_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to [Run]¬
        '''C:\Windows\Regedit.exe /s &quot;{InstallationDirectoryPath}\Prt&quot;&quot;.
        '''</summary>
        Friend Shared ReadOnly Property Printer_RunonceTemplate_ini() As String
            Get
                Return ResourceManager.GetString("Printer_RunonceTemplate_ini", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.0.0.4.1.00 to 3.0.0.4.1.01.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.0.0.4.1.00 to 3.0.0.4.1.01.¬
        '''          ¬
        '''– =====================================================================================¬
        '''¬
        '''ALTER TABLE __HistoryEntry ADD ¬
        '''	CustomData nvarchar(MAX) NULL¬
        '''¬
        '''– Incrementing the model version¬
        '''IF EXISTS (SELECT Value FROM [__Sessio [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3000004100RepositoryUpgrader_01_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3000004100RepositoryUpgrader_01_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.0.0.5.1.00 to 3.0.0.5.1.01.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.0.0.5.1.00 to 3.0.0.5.1.01.¬
        '''          ¬
        '''– =====================================================================================¬
        '''¬
        '''ALTER TABLE [General_ProductProperty] ALTER COLUMN Value nvarchar(MAX)¬
        '''¬
        '''– Incrementing the model version¬
        '''IF EXISTS (SELECT Value FROM [__SessionValue] WHERE ¬
        '''           Name = &apos;Th [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3000005100RepositoryUpgrader_01_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3000005100RepositoryUpgrader_01_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.1.0.0.1.00 to 3.1.0.0.1.01.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.1.0.0.1.00 to 3.1.0.0.1.01.¬
        '''          ¬
        '''– =====================================================================================¬
        '''                                             ¬
        ''' ALTER TABLE [MasterData_Distribution_Schedule]¬
        ''' 	ADD  [Rendering_PaginatedReport_XlsDocumentFormat_GereralOptions_Image0Scale]   float NULL¬
        ''' ALTER TABLE [MasterData_Distribution_Schedule]¬
        '''     ADD  [Rendering_PaginatedReport_XlsDocumentFo [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3001000100RepositoryUpgrader_01_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3001000100RepositoryUpgrader_01_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.1.0.0.1.00 to 3.1.0.0.1.01.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.1.0.0.1.00 to 3.1.0.0.1.01.¬
        '''          ¬
        '''– =====================================================================================¬
        '''      ¬
        '''Begin transaction¬
        '''– Document_Pictogram¬
        '''– Document_Report_siDocument_XlsFormat&apos;+¬
        '''ALTER TABLE [Document_Report_siDocument_XlsFormat] DROP constraint [R-Pictogram.Document_Report_siDocum [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3001000100RepositoryUpgrader_02_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3001000100RepositoryUpgrader_02_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.1.0.3.1.00 to 3.1.0.3.1.01.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.1.0.3.1.00 to 3.1.0.3.1.01.¬
        '''          ¬
        '''– =====================================================================================¬
        '''      ¬
        '''ALTER TABLE __HistoryEntry ADD ¬
        '''	CustomData nvarchar(MAX) NULL¬
        '''¬
        '''– Incrementing the model version¬
        '''IF EXISTS (SELECT Value FROM [__SessionValue] WHERE ¬
        '''           Name = &apos;The [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3003000100RepositoryUpgrader_01_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3003000100RepositoryUpgrader_01_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to –¬
        '''– Title:       QuabeTor Repository Upgrader from model version 3.6.7.100 to 3.6.7.101.¬
        '''– Nature: 	  QuabeTor schema definition source file.¬
        '''– SQL Version: Microsoft SQL 2000, 2005, 2008 and later¬
        '''– Remarks:     Implements the migration instructions to upgrade the datamodel version 3.6.7.100 to 3.6.7.101.¬
        '''          ¬
        '''– =====================================================================================¬
        '''      ¬
        '''Begin Transaction¬
        ''' ¬
        '''ALTER TABLE [General_Modification] ADD¬
        '''	ScriptCodeString nvarchar(4096) null¬
        '''¬
        '''– Incrementing the model version¬
        '''IF EXISTS (SELECT Value FROM [__SessionValue] WHERE ¬
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Sql_Version3006007100RepositoryUpgrader_01_sql() As String
            Get
                Return ResourceManager.GetString("Sql_Version3006007100RepositoryUpgrader_01_sql", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend Shared ReadOnly Property Tool_DComPermEx_exe() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Tool_DComPermEx_exe", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend Shared ReadOnly Property Tool_ntrights_exe() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Tool_ntrights_exe", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .BrowserBaseControl¬
        '''{¬
        '''	width: 100%;¬
        '''	height: 100%;¬
        '''}¬
        '''.ButtonBrowserField &gt; DIV¬
        '''{¬
        '''	width: 5em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_BrowserField_css() As String
            Get
                Return ResourceManager.GetString("Ui_BrowserField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ButtonBaseControl¬
        '''{¬
        '''	display: inline-block;¬
        '''	height: 1.7em;¬
        '''	width: 10em;¬
        '''	box-sizing: border-box;¬
        '''	overflow: hidden;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Button_css() As String
            Get
                Return ResourceManager.GetString("Ui_Button_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .CheckBoxInput¬
        '''{¬
        '''	appearance: checkbox;¬
        '''	margin: auto;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_CheckboxInput_css() As String
            Get
                Return ResourceManager.GetString("Ui_CheckboxInput_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ColorEditorBrowser &gt; TABLE &gt; TR &gt; TD:first-child &gt; INPUT¬
        '''{¬
        '''	display: inline-block;  ¬
        '''	white-space: nowrap;  ¬
        '''	width: 3em;¬
        '''	text-align: right;¬
        '''	margin: 0.2em 1em 0.2em 0.2em;¬
        '''}.
        '''		 ¬
        '''.ColorEditorBrowser &gt; TABLE &gt; TR &gt; TD:last-child &gt; INPUT¬
        '''{¬
        '''	display: inline-block;  ¬
        '''	white-space: nowrap;  ¬
        '''	width: 3em;¬
        '''	text-align: right;¬
        '''	margin: 0.2em;¬
        '''}¬
        '''.ColorEditorBrowser &gt; TABLE &gt; TR &gt; TD &gt; LABEL &gt; INPUT¬
        '''{¬
        '''	display: inline-block;  ¬
        '''	white-space: nowrap;  ¬
        '''	width: 3em;¬
        '''	text-align: right;¬
        '''	margin: 0.2em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_ColorEditor_css() As String
            Get
                Return ResourceManager.GetString("Ui_ColorEditor_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ColorFieldBrowser &gt; DIV¬
        '''{¬
        '''	width: 4em;¬
        '''	height: 1.1em;¬
        '''	border-style: solid;¬
        '''	border-color: Black;¬
        '''	border-width: 1px;¬
        '''	margin: auto;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_ColorField_css() As String
            Get
                Return ResourceManager.GetString("Ui_ColorField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ContainerBaseControl¬
        '''{¬
        '''	display: inline-block;  ¬
        '''	-webkit-margin-start: 0em;  ¬
        '''	-webkit-margin-end: 0em;  ¬
        '''	-webkit-margin-before: 0.5em;  ¬
        '''	-webkit-margin-after: 0.5em;  ¬
        ''' ¬
        '''	padding-left: 0.5em;  ¬
        '''	padding-right: 0.5em;  ¬
        '''	padding-top: 0.5em;  ¬
        '''	padding-bottom: 0.5em;  ¬
        ''' }.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Container_css() As String
            Get
                Return ResourceManager.GetString("Ui_Container_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ControlControl¬
        '''{¬
        '''	display: inline-block;  ¬
        ''' }.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Control_css() As String
            Get
                Return ResourceManager.GetString("Ui_Control_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .DaysOfWeekFieldBrowser &gt; DIV¬
        '''{¬
        '''	width: 40em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_DaysOfWeekField_css() As String
            Get
                Return ResourceManager.GetString("Ui_DaysOfWeekField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR &gt; TD:first-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	line-height: normal;¬
        '''}¬
        ''' ¬
        '''.ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR.Isolated &gt; TD:last-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	width: 100%;	¬
        '''	word-wrap:break-word;¬
        '''}¬
        ''' ¬
        '''.ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR &gt; TD:last-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	width: 100%;	¬
        '''	word-wrap:break-word;¬
        ''' }¬
        ''' ¬
        '''.ExecutionLogComposit [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_DayView_css() As String
            Get
                Return ResourceManager.GetString("Ui_DayView_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .FormInputControl¬
        '''{¬
        '''	white-space: nowrap; ¬
        '''	width: 10em;¬
        '''	border: solid;¬
        '''	height: 1.5em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_DropDownInput_css() As String
            Get
                Return ResourceManager.GetString("Ui_DropDownInput_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ExecutionCalendarBaseControl &gt; .CalendarHeader¬
        '''{¬
        '''	text-align	: center;¬
        '''}¬
        ''' ¬
        '''.ExecutionCalendarBaseControl &gt; .CalendarWeekHeaderBar &gt; .CalendarWeekHeaderBarItem¬
        '''{¬
        '''}¬
        ''' ¬
        '''.ExecutionCalendarBaseControl &gt; .Sheet &gt; .CalendarRowLeadTD¬
        '''{¬
        '''}¬
        ''' ¬
        '''.ExecutionCalendarBaseControl &gt; .Sheet &gt; .CalendarCell¬
        '''{¬
        '''}¬
        ''' ¬
        '''.ExecutionCalendarBaseControl &gt; .Sheet &gt; .CalendarDayView:not(.NotSelected) &gt; .CalendarCellContent¬
        '''{¬
        '''	border-style: solid;¬
        '''	border-width: 1px;¬
        '''	border-color: FF000080;¬
        ''' }¬
        '''.ExecutionCalendarBaseControl &gt; .Sheet &gt; .CalendarDayView.Running:not(.NotSelected) &gt; .CalendarCellContent¬
        '''{¬
        '''	border-style: solid;¬
        '''	b [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_ExecutionCalendar_css() As String
            Get
                Return ResourceManager.GetString("Ui_ExecutionCalendar_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR &gt; TD:first-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	line-height: normal;¬
        ''' }¬
        ''' ¬
        '''.ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR.Isolated &gt; TD:last-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	width: 100%;	¬
        '''	word-wrap:break-word;¬
        ''' }¬
        ''' ¬
        '''.ExecutionLogComposite &gt; .ScrollableTable &gt; DIV &gt; TABLE &gt; TR &gt; TD:last-child¬
        '''{¬
        '''	white-space:pre-line;¬
        '''	width: 100%;	¬
        '''	word-wrap:break-word;¬
        ''' }.
        '''</summary>
        Friend Shared ReadOnly Property Ui_ExecutionLogViewer_css() As String
            Get
                Return ResourceManager.GetString("Ui_ExecutionLogViewer_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .FieldBaseControl¬
        '''{¬
        '''	display: block;  ¬
        '''	padding-top: 1em;¬
        '''}¬
        ''' ¬
        '''.FieldBaseControl &gt;:first-child:not(.FieldLabel)¬
        '''{¬
        '''	padding-top: 0em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Field_css() As String
            Get
                Return ResourceManager.GetString("Ui_Field_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .GroupBaseControl¬
        '''{¬
        '''	display: table; ¬
        '''	width: 100%;¬
        '''}¬
        ''' ¬
        '''.GroupBaseControl:not(.NoScroll)¬
        '''{¬
        '''	overflow: auto;¬
        '''}¬
        ''' ¬
        '''.GroupBaseControl &gt; #Header¬
        '''{¬
        '''	font-weight: bold;¬
        '''	display: table;  ¬
        '''	width: 100%;¬
        '''}¬
        ''' ¬
        '''.GroupBaseControl &gt; .DividerBar¬
        '''{	¬
        ''' }¬
        '''.SideBySide¬
        '''{¬
        '''	table-layout:fixed;¬
        '''	white-space:nowrap;¬
        ''' }.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Group_css() As String
            Get
                Return ResourceManager.GetString("Ui_Group_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .LabelBaseControl¬
        '''{¬
        '''	display: inline-block;¬
        '''}¬
        ''' ¬
        '''.LabelBaseControl &gt; DIV¬
        '''{¬
        '''	display: inline-block;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Label_css() As String
            Get
                Return ResourceManager.GetString("Ui_Label_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!DOCTYPE html&gt;¬
        '''&lt;HTML xmlns=&quot;http://www.w3.org/1999/xhtml&quot; xml:lang=&quot;en&quot; lang=&quot;en&quot;&gt;¬
        '''&lt;HEAD&gt;¬
        ''' ¬
        '''	&lt;TITLE&gt;&lt;/TITLE&gt;¬
        '''  ¬
        '''	&lt;META name=&quot;google&quot; content=&quot;notranslate&quot; /&gt;¬
        '''  ¬
        '''	&lt;!-- ================================================= --&gt;¬
        '''	&lt;!-- QuabeTor specific HTML headers               --&gt;¬
        '''	&lt;!-- ================================================= --&gt;¬
        '''	&lt;META NAME=&quot;TimeInfo&quot; content=&quot;2018-03-21T13:07Z&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Description&quot;  content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Keywords&quot;     content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;CheckCaption&quot; content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Layout&quot;       content=&quot;Formatter&quot; /&gt;¬
        '''	&lt;META N [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_LoginPage_htm() As String
            Get
                Return ResourceManager.GetString("Ui_LoginPage_htm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .MainMenuControl .MenuItemSeparator¬
        '''{¬
        '''	margin:0.2em;¬
        '''	padding-right:0.3em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_MainMenu_css() As String
            Get
                Return ResourceManager.GetString("Ui_MainMenu_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .MonthView &gt; THEAD &gt; TR &gt; TD &gt; DIV¬
        '''{¬
        '''	text-align: center;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_MonthView_css() As String
            Get
                Return ResourceManager.GetString("Ui_MonthView_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to #NotificationDialog &gt; .Body &gt; DIV:nth-child(3)¬
        '''{¬
        '''	width: 100%;¬
        '''	text-align: center;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_NotificationDialog_css() As String
            Get
                Return ResourceManager.GetString("Ui_NotificationDialog_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .NumberFieldBrowser &gt; LABEL &gt; INPUT¬
        '''{¬
        '''	text-align:right;¬
        '''}¬
        '''.NumberCaption &gt; INPUT¬
        '''{¬
        '''	margin-top: 0.5em;¬
        '''	width: 5em;¬
        '''	text-align: right;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_NumberField_css() As String
            Get
                Return ResourceManager.GetString("Ui_NumberField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .NumberInput¬
        '''{¬
        '''	text-align:right;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_NumberInput_css() As String
            Get
                Return ResourceManager.GetString("Ui_NumberInput_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .PageBaseControl¬
        '''{¬
        '''	padding-left: 3em;¬
        ''' ¬
        '''	position: relative;  ¬
        '''}¬
        ''' ¬
        '''.PageBaseControl .PageHeaderLogo¬
        '''{¬
        '''	height:5em;¬
        '''	text-align:center;¬
        '''}¬
        '''.PageBaseControl .PageHeader &gt; .Notification.WarningNotification,¬
        '''.PageBaseControl .PageMainContent &gt; .Composite &gt; .Group,¬
        '''.PageBaseControl .PageFooter &gt; .Notification.WarningNotification¬
        '''{¬
        '''	border-style: none !important;¬
        '''}¬
        ''' ¬
        '''.PageBaseControl .PageHeader &gt; .Composite &gt; .Video¬
        '''{¬
        '''	display: inline-block;¬
        '''	vertical-align: top;¬
        '''    ¬
        '''	height: 5em;¬
        '''	width: 5 [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Page_css() As String
            Get
                Return ResourceManager.GetString("Ui_Page_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!DOCTYPE html&gt;¬
        '''&lt;HTML xmlns=&quot;http://www.w3.org/1999/xhtml&quot; xml:lang=&quot;en&quot; lang=&quot;en&quot;&gt;¬
        '''&lt;HEAD&gt;¬
        ''' ¬
        '''	&lt;TITLE&gt;QuabeTor&lt;/TITLE&gt;¬
        '''  ¬
        '''	&lt;META name=&quot;google&quot; content=&quot;notranslate&quot; /&gt;¬
        '''  ¬
        '''	&lt;!-- ================================================= --&gt;¬
        '''	&lt;!-- QuabeTor specific HTML headers               --&gt;¬
        '''	&lt;!-- ================================================= --&gt;¬
        '''	&lt;META NAME=&quot;Description&quot;  content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Keywords&quot;     content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;CheckCaption&quot; content=&quot;&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Layout&quot;       content=&quot;Formatter&quot; /&gt;¬
        '''	&lt;META NAME=&quot;Confirmation&quot; content=&quot;false&quot; /&gt;¬
        '''  ¬
        ''' [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Page_htm() As String
            Get
                Return ResourceManager.GetString("Ui_Page_htm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to const __PageLogic__ =¬
        '''{¬
        '''	ResetBasket: function (buttonControlName)¬
        '''	{¬
        '''		StoreAbstractFieldControlById(this, &quot;FileBasketSessionTitle&quot;, &quot;&quot;); ¬
        '''        UpdateAbstractFieldControl(this.AbstractFieldControlsById[&quot;FileBasketSessionStatus&quot;]);¬
        '''       }¬
        ''' };.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Page_js() As String
            Get
                Return ResourceManager.GetString("Ui_Page_js", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .PaginationFieldBrowser &gt; LABEL &gt; INPUT¬
        '''{¬
        '''	text-align:right;¬
        '''}¬
        '''¬
        '''.PaginationFieldBrowser &gt; .PaginationTextInput &gt; INPUT¬
        '''{¬
        '''	width:3em;¬
        '''	text-align:center;¬
        '''}¬
        '''¬
        '''.PaginationFieldBrowser &gt; .IconButton &gt; A,¬
        '''.PaginationFieldBrowser &gt; .IconButton &gt; ZBUTTON¬
        '''{¬
        '''	width: 1.7em;¬
        '''	height: 1.7em;¬
        '''}¬
        '''¬
        '''¬
        '''.PaginationFieldBrowser &gt; .PaginationInfo &gt; .DividerBar¬
        '''{¬
        ''' }.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Paginator_css() As String
            Get
                Return ResourceManager.GetString("Ui_Paginator_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .DefaultSheet¬
        '''{¬
        '''	padding-top: 0.3em;¬
        '''	padding-left: 0.7em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Sheet_css() As String
            Get
                Return ResourceManager.GetString("Ui_Sheet_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .SliderFieldBrowser &gt; DIV &gt; .Body¬
        '''{¬
        '''	display: inline; ¬
        '''     margin: 0em;¬
        '''     padding-left: 3px;¬
        '''     padding-right: 3px;¬
        '''     top:0em; left: 0em; position: absolute;¬
        '''     background-color: Undefined;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_SliderField_css() As String
            Get
                Return ResourceManager.GetString("Ui_SliderField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .SymbolBaseControl¬
        '''{¬
        '''	width: 1em;¬
        '''	height: 1em;¬
        '''}¬
        ''' ¬
        '''.SymbolBaseControl &gt; SVG¬
        '''{¬
        '''	overflow: Visible;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Symbol_css() As String
            Get
                Return ResourceManager.GetString("Ui_Symbol_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Table_css() As String
            Get
                Return ResourceManager.GetString("Ui_Table_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to (function ()¬
        '''{¬
        '''	&apos;use strict&apos;;¬
        '''¬
        '''	class QuabeTorTables extends QuabeTorTablesBase¬
        '''	{¬
        '''		constructor()¬
        '''		{¬
        '''			super();¬
        '''		}¬
        '''	}¬
        '''¬
        '''	global.QuabeTorTables = new QuabeTorTables();¬
        '''})();¬
        ''' .
        '''</summary>
        Friend Shared ReadOnly Property Ui_Table_js() As String
            Get
                Return ResourceManager.GetString("Ui_Table_js", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .TextInputBaseControl¬
        '''{¬
        '''	margin: 0.1em;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TextInput_css() As String
            Get
                Return ResourceManager.GetString("Ui_TextInput_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to (function ()¬
        '''{¬
        '''    ¬
        '''	&apos;use strict&apos;;¬
        '''¬
        '''	class QuabeTorTextInput extends QuabeTorTextInputBase¬
        '''	{¬
        '''		constructor()¬
        '''		{¬
        '''			super();¬
        '''		}¬
        '''		¬
        '''		LoadControl(properties){¬
        '''			// register search delegate ...¬
        '''			//var nodeInterface = properties.nodeInterface;¬
        '''			//if (nodeInterface != null)¬
        '''			//{¬
        '''			//	let searchHandler = function() { __PageLogic__.UpdateAbstractTextBo [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TextInput_js() As String
            Get
                Return ResourceManager.GetString("Ui_TextInput_js", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .AbstractTextLiteral¬
        '''{¬
        '''	display: inline-block;¬
        '''	vertical-align: top;¬
        '''    ¬
        '''	height: 5em;¬
        '''	width: 5em;}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TextLiteral_css() As String
            Get
                Return ResourceManager.GetString("Ui_TextLiteral_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .PageBaseControl¬
        '''{¬
        '''	padding-left: 3em;¬
        ''' ¬
        '''	position: relative;  ¬
        ''' }¬
        ''' ¬
        '''.PageBaseControl .PageHeaderLogo¬
        '''{¬
        '''	height:5em;¬
        '''	text-align:center;¬
        '''}¬
        '''.PageBaseControl .PageHeader &gt; .Notification.WarningNotification,¬
        '''.PageBaseControl .PageMainContent &gt; .Composite &gt; .Group,¬
        '''.PageBaseControl .PageFooter &gt; .Notification.WarningNotification¬
        ''' {¬
        '''	border-style: none !important;¬
        ''' }¬
        ''' ¬
        '''.PageBaseControl .PageHeader &gt; .Composite &gt; .Video¬
        '''{¬
        '''	display: inline-block;¬
        '''	vertical-align: top;¬
        '''    ¬
        '''	height: 5em;¬
        '''	width:  [rest of string was truncated]&quot;;.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TileGrid_css() As String
            Get
                Return ResourceManager.GetString("Ui_TileGrid_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to global.TimerControl =¬
        '''{¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_Timer_js() As String
            Get
                Return ResourceManager.GetString("Ui_Timer_js", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .TimeSpanFieldBrowser &gt; LABEL &gt; INPUT,¬
        '''.TimeSpanFieldBrowser &gt; #Body &gt; DROPDOWN¬
        '''{¬
        '''	display: inline-block; ¬
        '''}¬
        '''.TimeSpanFieldBrowser &gt; LABEL &gt; INPUT¬
        '''{¬
        '''	width: 4em;¬
        '''	text-align:center; ¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TimeSpanField_css() As String
            Get
                Return ResourceManager.GetString("Ui_TimeSpanField_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .FormOutputControl &gt; Details &gt; Summary &gt; .Body &gt; UL &gt; LI¬
        '''{¬
        '''	margin-left: -0.5em;¬
        '''	white-space: nowrap;¬
        '''}.
        '''</summary>
        Friend Shared ReadOnly Property Ui_TreeView_css() As String
            Get
                Return ResourceManager.GetString("Ui_TreeView_css", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.4.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

' Reads and edits an XML configuration file laid out as
' Configuration/Applications/Application/Modes/Mode/Properties/Property beneath the document's
' root element. Each Application carries a current Mode attribute, and each Property carries a
' Name and a Value. A constructor picks the file path and calls LoadDOM once. After that, every
' query and edit works on the in-memory m_ConfigDOM, and nothing reaches disk until Save writes
' the whole document back to the same path. Name lookups at every level ignore ASCII case, and
' edits that cannot find their Application or Mode do nothing, so AddConfigSection must run before
' properties can go into a new section.
Imports System.Xml
Imports System.Configuration
Imports System.IO

Public Class clsConfigMgr_Manager

    Private m_blnUseGlobal As Boolean = True
    ''' <summary>
    ''' Parsed document shared by every member. It stays Nothing until LoadDOM runs, and each query
    ''' and edit dereferences it without checking.
    ''' </summary>
    Private m_ConfigDOM As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Default path that the constructors may replace. Save writes back to whichever path was
    ''' finally chosen, so an instance opened on the master file saves over the master.
    ''' </summary>
    Private m_ConfigFile As String = "C:\OBRANEXFramework\clsConfigMgr_XML.xml"
    ''' <summary>
    ''' Stays empty unless a prefix constructor ran. Reconcile_Master_And_User_Config_File passes it
    ''' on when it builds the user manager.
    ''' </summary>
    Private m_ConfigFilePrefix As String = String.Empty

    Public Sub New()

        ' When the global file is absent, the fallback is a relative name resolved against the
        ' process's current directory, and LoadDOM throws if that file is missing too.
        If Not System.IO.File.Exists(m_ConfigFile) Then

            m_ConfigFile = "ConfigMgr_Local.xml"

        End If

        LoadDOM()

    End Sub

    Public Sub New(ByVal ConfigFilePrefix As String)

        m_ConfigFilePrefix = ConfigFilePrefix

        ' With prefix "Acct", this uses C:\OBRANEXFramework\AcctclsConfigMgr_XML.xml if it exists;
        ' otherwise it uses the relative file AcctConfigMgr_Local.xml.
        If IO.File.Exists(_GlobalFilePathPrefixName(ConfigFilePrefix)) Then

            m_ConfigFile = _GlobalFilePathPrefixName(ConfigFilePrefix)

        Else
            m_ConfigFile = ConfigFilePrefix & "ConfigMgr_Local.xml"
        End If

        LoadDOM()

    End Sub

    Public Sub New(ByVal Use_Global_And_Create_If_Needed As Boolean, ByVal ConfigFilePrefix As String)

        m_ConfigFilePrefix = ConfigFilePrefix

        ' The global path is chosen whatever the flag says. With the flag False and no file at
        ' that path, LoadDOM fails on the missing file.
        m_ConfigFile = _GlobalFilePathPrefixName(ConfigFilePrefix)

        If Use_Global_And_Create_If_Needed = True Then
            ' Create file.
            If IO.File.Exists(m_ConfigFile) = False Then
                ' File.Copy throws if the master file is absent. It never overwrites, because it
                ' only runs when the target does not exist yet.
                IO.File.Copy("C:\OBRANEXFramework\Master_User_clsConfigMgr_XML.xml", m_ConfigFile)
            End If
        End If

        LoadDOM()

    End Sub


    ''' <summary>
    ''' The Load_Master value is never read, so any call of this overload opens the master file.
    ''' </summary>
    Public Sub New(ByVal Load_Master As Boolean)

        m_ConfigFile = "C:\OBRANEXFramework\Master_User_clsConfigMgr_XML.xml"

        LoadDOM()

    End Sub

    Private Function _GlobalFilePathPrefixName(ByVal ConfigFilePrefix As String) As String

        ' For example, prefix "Acct" gives C:\OBRANEXFramework\AcctclsConfigMgr_XML.xml.
        Return "C:\OBRANEXFramework\" & ConfigFilePrefix & "clsConfigMgr_XML.xml"

    End Function


    ''' <summary>
    ''' Copies into this instance's document every property name that the master list has and the
    ''' user list lacks, placing it under this document's current mode for AppName. Existing values
    ''' are left untouched. If AppName or that mode is absent here, AddProperty adds nothing, yet
    ''' the flag is still set and Save still runs.
    ''' </summary>
    Public Sub Reconcile_Master_And_User_Config_File(ByVal AppName As String)
        Dim blnMasterAdded As Boolean = False

        ' These two managers are built only to read their property lists. The additions go into
        ' m_ConfigDOM, not into Config_User.
        Dim Config_Master As New clsConfigMgr(True, AppName)
        Dim Config_User As New clsConfigMgr(AppName, m_ConfigFilePrefix)

        ' The mode is read once from this document. It is empty when AppName is not found, and
        ' then no Mode matches in AddProperty.
        Dim strMode As String = GetConfigSectionCurrentMode(AppName)

        ' Get both collections of keys and values into Hash Tables.
        Dim Master_Hash As Hashtable = Config_Master.GetPropertyList
        Dim User_Hash As Hashtable = Config_User.GetPropertyList

        ' Go through the Master list and if the User list does not have an
        ' item then, add to the User list.

        ' Parse and initialize
        Dim entryAdded As DictionaryEntry
        ' Hashtable enumeration order is not defined, so the added properties are appended in no
        ' guaranteed order.
        For Each entryAdded In Master_Hash
            ' if user list does not have item, add.
            If User_Hash.ContainsKey(entryAdded.Key) = False Then
                ' add item.
                AddProperty(AppName, strMode, CType(entryAdded.Key, String), CType(entryAdded.Value, String))
                ' toggle flag.
                blnMasterAdded = True
            End If
        Next

        ' When nothing was added, Save is skipped and the file on disk stays untouched.
        If blnMasterAdded = True Then
            ' Save to persist added items.
            Save()
        End If

    End Sub

    Public Function GetConfigSectionList() As System.Collections.Generic.List(Of String)


        Dim xnodes As XmlNodeList = Nothing
        Dim strList As New List(Of String)

        ' The path is relative to the root element, so the root must hold a Configuration child.
        ' Each Application must have a Name attribute, or the loop throws. An empty list comes
        ' back when nothing matches.
        xnodes = m_ConfigDOM.DocumentElement.SelectNodes("Configuration/Applications/Application")
        If xnodes.Count > 0 Then
            ' Add application to list
            For Each xnode As XmlNode In xnodes
                strList.Add(xnode.Attributes("Name").InnerText)
            Next
        End If
        Return strList

    End Function

    Public Function GetConfigSectionModes(ByVal pstrApplication As String) As System.Collections.Generic.List(Of String)

        Dim xnodes As XmlNodeList = Nothing
        Dim strList As New List(Of String)

        ' translate lowercases only A to Z in the stored Name, and the argument is lowered with
        ' ToLower. So "MyApp" matches Name="MYAPP", but letters outside A to Z match only if they
        ' are already stored in lower case.
        xnodes = m_ConfigDOM.DocumentElement.SelectNodes("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']/Modes/Mode")
        If xnodes.Count > 0 Then
            ' Add mode to list
            For Each xnode As XmlNode In xnodes
                strList.Add(xnode.Attributes("Name").InnerText)
            Next
        End If
        Return strList

    End Function

    Public Function GetConfigSectionModeProperties(ByVal pstrApplication As String, ByVal pstrMode As String) As System.Collections.Generic.List(Of String)

        Dim xnodes As XmlNodeList = Nothing
        Dim strList As New List(Of String)

        ' Both the application filter and the mode filter must match. If several Applications
        ' share a name, properties from every matching one are listed.
        xnodes = m_ConfigDOM.DocumentElement.SelectNodes("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']/Modes/Mode[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrMode.ToLower & "']/Properties/Property")
        If xnodes.Count > 0 Then
            ' Add property to list
            For Each xnode As XmlNode In xnodes
                strList.Add(xnode.Attributes("Name").InnerText)
            Next
        End If

        Return strList

    End Function

    Public Function GetConfigSectionModePropertyValue(ByVal pstrApplication As String, ByVal pstrMode As String, ByVal pstrProperty As String) As String

        Dim xnode As XmlNode = Nothing

        ' Returns empty for a missing application, mode, property or Value attribute alike, so
        ' callers cannot tell an absent property from an empty value. When names are duplicated,
        ' the first match in document order wins.
        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']/Modes/Mode[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrMode.ToLower & "']/Properties/Property[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrProperty.ToLower & "']")
        If xnode IsNot Nothing AndAlso xnode.Attributes("Value") IsNot Nothing Then
            Return xnode.Attributes("Value").InnerText
        Else
            Return String.Empty
        End If

    End Function

    Public Function GetConfigSectionCurrentMode(ByVal pstrApplication As String) As String

        Dim xnode As XmlNode = Nothing
        Dim strMode As String = String.Empty

        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")
        If Not xnode Is Nothing Then
            ' A missing Application yields the empty string, but an Application found without a
            ' Mode attribute makes this line throw.
            strMode = xnode.Attributes("Mode").InnerText
        End If
        Return strMode

    End Function

    Private Sub LoadDOM()

        ' The guard turns any later call into a no-op, so the file is read once per instance and
        ' re-reading it needs a new instance.
        If m_ConfigDOM Is Nothing Then
            m_ConfigDOM = New XmlDocument
            m_ConfigDOM.Load(m_ConfigFile)
        End If

    End Sub

    Public Sub AddConfigSection(ByVal pstrApplication As String, ByVal pstrMode As String)

        Dim ndNew As XmlNode = Nothing
        Dim ndAppNode As XmlNode = Nothing
        Dim ndModeNode As XmlNode = Nothing
        Dim ndPropertyNode As XmlNode = Nothing
        Dim ndXMLAttribute As XmlAttribute = Nothing
        Dim ndModesNode As XmlNode = Nothing

        ' Configuration/Applications must already exist, because a new Application is appended
        ' under it.
        ndAppNode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications")
        ndNew = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")

        ' Add Application
        If ndNew Is Nothing Then
            ' Create new application 

            ' Add Application Node
            ndNew = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Application", m_ConfigDOM.NamespaceURI)
            ' A new Application gets both Name and Mode, so its current mode becomes the one being
            ' created.
            ndXMLAttribute = m_ConfigDOM.CreateAttribute("Name")
            ndXMLAttribute.InnerText = pstrApplication
            ndNew.Attributes.Append(ndXMLAttribute)
            ndXMLAttribute = m_ConfigDOM.CreateAttribute("Mode")
            ndXMLAttribute.InnerText = pstrMode
            ndNew.Attributes.Append(ndXMLAttribute)

            ' Add Modes
            ndModeNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Modes", m_ConfigDOM.NamespaceURI)
            ndNew.AppendChild(ndModeNode)
            ' Re-selecting Modes returns the node just appended, since a new Application has no
            ' other children.
            ndModesNode = ndNew.SelectSingleNode("Modes")

            ' Add Mode
            ndModeNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Mode", m_ConfigDOM.NamespaceURI)
            ndXMLAttribute = m_ConfigDOM.CreateAttribute("Name")
            ndXMLAttribute.InnerText = pstrMode
            ndModeNode.Attributes.Append(ndXMLAttribute)
            ndModesNode.AppendChild(ndModeNode)
            ' The first Mode under the new Application is the one just added, so Properties lands
            ' under it.
            ndModesNode = ndNew.SelectSingleNode("Modes/Mode")
            ' Add properties

            ndPropertyNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Properties", m_ConfigDOM.NamespaceURI)
            ndModesNode.AppendChild(ndPropertyNode)

            ' Append MainNode to root node
            ndAppNode.AppendChild(ndNew)

        Else    ' Required Application node exists so add Mode

            ' Add Modes
            ndModesNode = ndNew.SelectSingleNode("Modes")

            ' Add Mode
            ndModeNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Mode", m_ConfigDOM.NamespaceURI)
            ' This branch needs the existing Application to have a Modes child; otherwise the
            ' AppendChild below is called on Nothing. No check is made for a Mode of the same
            ' name, so a repeat call appends a second Mode element. The Application's Mode
            ' attribute is left unchanged here.
            ndXMLAttribute = m_ConfigDOM.CreateAttribute("Name")
            ndXMLAttribute.InnerText = pstrMode
            ndModeNode.Attributes.Append(ndXMLAttribute)
            ndModesNode.AppendChild(ndModeNode)
            ' Pointing at the new Mode makes the Properties node attach to it rather than to
            ' Modes.
            ndModesNode = ndModeNode

            ' Add properties Node
            ndPropertyNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Properties", m_ConfigDOM.NamespaceURI)
            ndModesNode.AppendChild(ndPropertyNode)

        End If

    End Sub

    Public Sub SetConfigSectionMode(ByVal pstrApplication As String, ByVal pstrMode As String)

        Dim xnode As XmlNode = Nothing

        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")

        If xnode IsNot Nothing Then

            ' Only the Mode attribute changes, and no check is made that a Mode of that name
            ' exists. The Application must already carry a Mode attribute, or this throws.
            xnode.Attributes("Mode").InnerText = pstrMode

        End If

    End Sub

    Public Sub SetPropertyValue(ByVal pstrApplication As String, ByVal pstrMode As String, ByVal pstrProperty As String, ByVal pstrValue As String)

        Dim xnode As XmlNode = Nothing
        Dim xmodenode As XmlNode = Nothing
        Dim xpropertynode As XmlNode = Nothing

        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")
        If xnode IsNot Nothing Then

            xmodenode = xnode.SelectSingleNode("Modes/Mode[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrMode.ToLower & "']")

            If xmodenode IsNot Nothing Then

                ' Found only inside the given Mode, so the same property name under other modes is
                ' unaffected.
                xpropertynode = xmodenode.SelectSingleNode("Properties/Property[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrProperty.ToLower & "']")
                If xpropertynode IsNot Nothing Then

                    ' The matched Property must already have a Value attribute, or this line
                    ' throws.
                    xpropertynode.Attributes("Value").InnerText = pstrValue

                Else    ' Does not exist so add

                    ' AddProperty repeats the application and mode lookups and appends a new
                    ' Property. A missing application or mode makes the whole call a silent no-op.
                    AddProperty(pstrApplication, pstrMode, pstrProperty, pstrValue)

                End If
            End If

        End If

    End Sub

    Public Sub AddProperty(ByVal pstrApplication As String, ByVal pstrMode As String, ByVal pstrProperty As String, ByVal pstrValue As String)

        Dim xnode As XmlNode = Nothing
        Dim xmodenode As XmlNode = Nothing
        Dim xpropertiesnode As XmlNode = Nothing
        Dim xpropertynode As XmlNode = Nothing
        Dim xdummynode As XmlNode = Nothing
        Dim ndXMLAttribute As XmlAttribute = Nothing

        ' Each level is looked up in turn, and a missing Application, Mode or Properties node
        ' means nothing is added and no error is raised. No check is made for an existing property
        ' of the same name, so SetPropertyValue is the way to update a value without creating a
        ' duplicate.
        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")

        ' Does application exist ?
        If xnode IsNot Nothing Then

            xmodenode = xnode.SelectSingleNode("Modes/Mode[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrMode.ToLower & "']")

            'Does Mode exist ?
            If xmodenode IsNot Nothing Then

                'Get Properties Node
                xpropertiesnode = xmodenode.SelectSingleNode("Properties")

                ' Does Properties node exist?
                If xpropertiesnode IsNot Nothing Then

                    ' Create Property Node
                    xpropertynode = m_ConfigDOM.CreateNode(XmlNodeType.Element, "Property", m_ConfigDOM.NamespaceURI)

                    ' Add Name attribte
                    ndXMLAttribute = m_ConfigDOM.CreateAttribute("Name")
                    ndXMLAttribute.InnerText = pstrProperty
                    xpropertynode.Attributes.Append(ndXMLAttribute)

                    ' Add Value attribute
                    ndXMLAttribute = m_ConfigDOM.CreateAttribute("Value")
                    ndXMLAttribute.InnerText = pstrValue
                    xpropertynode.Attributes.Append(ndXMLAttribute)

                    ' Add Dummy node to fix XML bug
                    xdummynode = m_ConfigDOM.CreateNode(XmlNodeType.Text, "empty_text_node", m_ConfigDOM.NamespaceURI)
                    ' Giving the new Property a child now means Save's zero-children check has
                    ' nothing to add for it later.
                    xpropertynode.AppendChild(xdummynode)

                    ' Add property.
                    xpropertiesnode.AppendChild(xpropertynode)

                End If

            End If

        End If

    End Sub

    Public Sub DeleteProperty(ByVal pstrApplication As String, ByVal pstrMode As String, ByVal pstrProperty As String)

        Dim xnode As XmlNode = Nothing
        Dim xmodenode As XmlNode = Nothing
        Dim xpropertiesnode As XmlNode = Nothing
        Dim xpropertynode As XmlNode = Nothing

        xnode = m_ConfigDOM.DocumentElement.SelectSingleNode("Configuration/Applications/Application[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrApplication.ToLower & "']")

        ' Does application exist ?
        If Not xnode Is Nothing Then

            xmodenode = xnode.SelectSingleNode("Modes/Mode[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrMode.ToLower & "']")

            'Does Mode exist ?
            If Not xmodenode Is Nothing Then

                'Get Properties Node
                xpropertiesnode = xmodenode.SelectSingleNode("Properties")

                ' Does property exist?
                xpropertynode = xmodenode.SelectSingleNode("Properties/Property[translate(@Name, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz')='" & pstrProperty.ToLower & "']")

                ' Only the first matching Property is removed, so any later duplicates of the same
                ' name stay in the document.
                If (Not xpropertynode Is Nothing) AndAlso (Not xpropertiesnode Is Nothing) Then
                    ' Property exists so delete it.
                    xpropertiesnode.RemoveChild(xpropertynode)
                Else    ' Property does not exist, nothing to delete so go on to something else.
                End If
            Else    ' Mode does not exist so nothing to do.
            End If
        Else    ' Application does not exist so nothing to to.
        End If


    End Sub

    Public Sub Save()

        Dim xnodes As XmlNodeList = Nothing
        Dim ndDummyNode As XmlNode = Nothing

        ' Every Property under every application and mode is checked below, not only the edited
        ' ones.
        If m_ConfigDOM IsNot Nothing Then

            ' Get properties for save.
            xnodes = m_ConfigDOM.DocumentElement.SelectNodes("Configuration/Applications/Application/Modes/Mode/Properties/Property")

            ' Do we have a prooperty?
            For Each xnode As XmlNode In xnodes
                ' Property without Dummy node so create it.
                If xnode.ChildNodes.Count = 0 Then
                    ' Add Dummy node to fix XML bug of not writing parent node with blank children.
                    ndDummyNode = m_ConfigDOM.CreateNode(XmlNodeType.Text, "empty_text_node", m_ConfigDOM.NamespaceURI)
                    ' The node is appended to the live document, so it stays in memory after the
                    ' save as well.
                    xnode.AppendChild(ndDummyNode)
                End If
            Next

            Dim settings As XmlWriterSettings = New XmlWriterSettings()
            settings.Indent = True
            settings.NewLineOnAttributes = False
            ' Output is indented and has no XML declaration, and it replaces the whole content of
            ' the file at m_ConfigFile.
            settings.OmitXmlDeclaration = True

            ' Disposing the writer at the end of the Using block flushes it and closes the file,
            ' so the file is complete once Save returns.
            Using writer As XmlWriter = XmlWriter.Create(m_ConfigFile, settings)
                m_ConfigDOM.Save(writer)
            End Using

        End If

    End Sub

End Class

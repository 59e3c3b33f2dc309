''' <summary>
''' Reads the settings of one application section, in that section's current mode, through
''' clsConfigMgr_Manager.
''' </summary>
Public Class clsConfigMgr

    Private m_Manager As clsConfigMgr_Manager = Nothing
    Private m_strApplication As String = String.Empty

    Public Sub New(ByVal pstrApplication As String)

        m_strApplication = pstrApplication
        m_Manager = New clsConfigMgr_Manager()

    End Sub

    ''' <summary>
    ''' Reads the master file; the flag only picks this overload, as in clsConfigMgr_Manager.
    ''' </summary>
    Public Sub New(ByVal Load_Master As Boolean, ByVal pstrApplication As String)

        m_strApplication = pstrApplication
        m_Manager = New clsConfigMgr_Manager(Load_Master)

    End Sub

    Public Sub New(ByVal pstrApplication As String, ByVal ConfigFilePrefix As String)

        m_strApplication = pstrApplication
        m_Manager = New clsConfigMgr_Manager(ConfigFilePrefix)

    End Sub

    ''' <summary>
    ''' The property's value in the section's current mode; an empty string when missing.
    ''' </summary>
    Public Function GetProperty(ByVal pstrProperty As String) As String

        Return m_Manager.GetConfigSectionModePropertyValue(m_strApplication, m_Manager.GetConfigSectionCurrentMode(m_strApplication), pstrProperty)

    End Function

    ''' <summary>
    ''' With blnTrim True the value comes back without leading and trailing white space.
    ''' </summary>
    Public Function GetProperty(ByVal pstrProperty As String, ByVal blnTrim As Boolean) As String

        If blnTrim Then
            Return GetProperty(pstrProperty).Trim()
        End If
        Return GetProperty(pstrProperty)

    End Function

    ''' <summary>
    ''' Name to value for every property of the section's current mode.
    ''' </summary>
    Public Function GetPropertyList() As Hashtable

        Dim htList As New Hashtable
        Dim strMode As String = m_Manager.GetConfigSectionCurrentMode(m_strApplication)

        For Each strProperty As String In m_Manager.GetConfigSectionModeProperties(m_strApplication, strMode)
            htList(strProperty) = m_Manager.GetConfigSectionModePropertyValue(m_strApplication, strMode, strProperty)
        Next
        Return htList

    End Function

End Class

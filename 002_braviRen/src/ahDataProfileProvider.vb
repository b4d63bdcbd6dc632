' ASP.NET profile provider that stores profile properties in a metadata database, keyed by the
' user name held in the session's rdSecurity object. GetPropertyValues first builds a value for
' every requested property. Only when a session exists, ahProduct is set and is not "AL", and a
' signed-in user is present does it overlay the values stored by ahMetadata.GetUserProfile. It
' then sets ApplicationTheme from a group or user default theme. SetPropertyValues uses the same
' session guards, merges each value into the profile table and hands that table to
' UpdateUserProfile. Both depend on the session keys ahProduct, rdSecurity, ahDBContext and
' ahUserGroupID, and every management operation throws NotSupportedException.
Option Strict On
Imports System.Collections.Specialized
Imports System.Configuration.Provider
Imports System.Web
Imports System.Web.Profile
Imports System.Configuration

Public Class ahDataProfileProvider
    Inherits System.Web.Profile.ProfileProvider

    ''' <summary>
    ''' Any read or write of ApplicationName throws, so nothing may rely on it.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            ' Not using the application name, so throw NotSupportedException
            Throw New NotSupportedException()
        End Get
        Set(ByVal Value As String)
            ' Not using the application name, so throw NotSupportedException
            Throw New NotSupportedException()
        End Set
    End Property

    ''' <summary>
    ''' Fills in defaults, lets the base class consume the standard entries, then rejects any
    ''' attribute left over.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
        If IsNothing(config) Then
            Throw New ArgumentNullException("config")
        End If

        If String.IsNullOrEmpty(name) Then
            name = "TextFileProfileProvider"
        End If

        ' Removing before adding matters because NameValueCollection.Add appends to an existing
        ' key, which would keep an empty description alongside the new one.
        If String.IsNullOrEmpty(config("description")) Then
            config.Remove("description")
            config.Add("description", "Text file profile provider")
        End If

        ' Initialize the abstract base class
        MyBase.Initialize(name, config)


        ' ProviderBase.Initialize removes the description entry, so any key still present is
        ' unknown. Only the first one is reported: a config holding applicationName="x" throws
        ' "Unrecognized attribute: applicationName".
        If config.Count > 0 Then
            Dim attr As String = config.GetKey(0)
            If Not String.IsNullOrEmpty(attr) Then
                Throw New ProviderException("Unrecognized attribute: " & attr)
            End If
        End If
    End Sub

    Public Overloads Overrides Function GetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal properties As System.Configuration.SettingsPropertyCollection) As System.Configuration.SettingsPropertyValueCollection

        Dim propertyValues As New SettingsPropertyValueCollection()

        ' An empty request returns an empty collection without touching the session.
        If properties.Count = 0 Then Return propertyValues

        ' Loop through each of the SettingsProperty objects in the properties paramter
        Dim settingsProperty As SettingsProperty

        For Each settingsProperty In properties
            ' ProviderSpecific properties are changed on the shared SettingsProperty itself. An
            ' Integer or String property becomes String, and any other type, such as a list,
            ' becomes Xml, so the stored text can be deserialized.
            If settingsProperty.SerializeAs = SettingsSerializeAs.ProviderSpecific Then
                If settingsProperty.PropertyType.IsPrimitive Or settingsProperty.PropertyType.Equals(GetType(String)) Then
                    settingsProperty.SerializeAs = SettingsSerializeAs.String
                Else
                    settingsProperty.SerializeAs = SettingsSerializeAs.Xml
                End If
            End If

            ' Each value starts at the property's default and is overwritten below only when a
            ' matching stored row or a default theme exists.
            propertyValues.Add(New SettingsPropertyValue(settingsProperty))
        Next

        ' Apply Theme in Session only if theme is not set in Profile
        If IsNothing(HttpContext.Current.Session) Then Return propertyValues
        Dim ahProduct As String = CType(HttpContext.Current.Session("ahProduct"), String)
        If IsNothing(ahProduct) OrElse ahProduct = "AL" Then
            Return propertyValues
        End If

        Dim rdSec As rdServer.rdSecurity = CType(HttpContext.Current.Session("rdSecurity"), rdServer.rdSecurity)
        If IsNothing(rdSec) Then Return propertyValues

        Dim userName As String = rdSec.UserName

        ' If rdSec.UserName  is nothing then its possible that the user
        ' is not signed in yet (this is Anonymous user)
        If String.IsNullOrEmpty(userName) Then Return propertyValues

        ' The session must hold a DatabaseContext under ahDBContext whenever a signed-in user
        ' exists, because its MetadataConnection is used directly.
        Dim ahDBC As DatabaseContext = CType(HttpContext.Current.Session("ahDBContext"), DatabaseContext)
        Dim ahMeta As New ahMetadata(ahDBC.MetadataConnection)

        Dim profDs As DataTable = ahMeta.GetUserProfile(userName)
        Dim spvProfile As SettingsPropertyValue
        Dim prDr As DataRow
        For Each prDr In profDs.Rows
            ' The stored ApplicationTheme row is always skipped, so the theme comes only from the
            ' defaults applied after this loop.
            If prDr.Item("PropertyName").ToString = "ApplicationTheme" Then
                ' Theme is set in Profile. Not reading from profile here
                ' to get messed up by the Profile class being set in Profile
                Continue For
            End If
            ' The collection indexer gives Nothing for stored properties that were not requested,
            ' and those rows are ignored.
            spvProfile = propertyValues(prDr.Item("PropertyName").ToString)
            if Not IsNothing(spvProfile) Then
                ' The stored text becomes SerializedValue and is then deserialized according to
                ' the property's SerializeAs, so Xml properties need XML text in the database.
                spvProfile.SerializedValue = CObj(prDr.Item("PropertyValue").ToString)
            End If
        Next

        ' If User doesn't have his theme set in Profile then apply group default
        ' Theme even in session.
        ' Apply Theme from the group if one exists
        spvProfile = propertyValues("ApplicationTheme")
        If Not IsNothing(spvProfile) Then
            Dim themeName As String
            ' CInt(Nothing) is 0, so a missing group ID falls back to the user default. A group ID
            ' of 5 uses that group's theme instead.
            Dim ahUserGroupID As Integer = CInt(HttpContext.Current.Session("ahUserGroupID"))
            If ahUserGroupID > 0 Then
                themeName = ahMeta.GetDefaultThemeForUserGroup(ahUserGroupID)
            Else ' Try for user default theme
                themeName = ahMeta.GetDefaultThemeForUser(userName)
            End If

            ' A null or empty theme name leaves ApplicationTheme at its default.
            If Not String.IsNullOrEmpty(themeName) Then
                spvProfile.SerializedValue = CObj(themeName)
            End If
        End If

        Return propertyValues
    End Function

    Public Overloads Overrides Sub SetPropertyValues(ByVal context As System.Configuration.SettingsContext, ByVal properties As System.Configuration.SettingsPropertyValueCollection)
        If IsNothing(HttpContext.Current.Session) Then Exit Sub

        Dim ahProduct As String = CType(HttpContext.Current.Session("ahProduct"), String)
        ' These are the same guards as in GetPropertyValues, minus the empty user name check.
        If IsNothing(ahProduct) OrElse ahProduct = "AL" Then Exit Sub

        Dim rdSec As rdServer.rdSecurity = CType(HttpContext.Current.Session("rdSecurity"), rdServer.rdSecurity)
        If IsNothing(rdSec) Then Exit Sub

        Dim userName As String = rdSec.UserName

        Dim ahDBC As DatabaseContext = CType(HttpContext.Current.Session("ahDBContext"), DatabaseContext)
        Dim ahMeta As New ahMetadata(ahDBC.MetadataConnection)

        ' The user ID is stamped on new rows and passed to the update.
        Dim userID As Integer = ahMeta.GetUserID(userName)

        Dim profileDT As DataTable = ahMeta.GetUserProfile(userName)
        Dim prfDR As DataRow

        For Each spv As SettingsPropertyValue In properties
            ' Rows.Find needs the table from GetUserProfile to have a primary key whose value is
            ' the property name; without one, Find throws MissingPrimaryKeyException.
            prfDR = profileDT.Rows.Find(spv.Property.Name)
            If prfDR Is Nothing Then
                prfDR = profileDT.NewRow
                ' New rows carry UserProfileID -1, while existing rows keep their ID and only
                ' their value is changed.
                prfDR.Item("UserProfileID") = -1
                prfDR.Item("UserID") = userID
                prfDR.Item("PropertyName") = spv.Property.Name
                ' Every property is written, ApplicationTheme included, even though
                ' GetPropertyValues ignores the stored theme.
                prfDR.Item("PropertyValue") = spv.SerializedValue

                profileDT.Rows.Add(prfDR)
            Else
                prfDR.Item("PropertyValue") = spv.SerializedValue
            End If
        Next

        ' The whole table is passed, with both changed and unchanged rows.
        ahMeta.UpdateUserProfile(userID, profileDT)
    End Sub

    ''' <summary>
    ''' This and the other profile management members below are unsupported and always throw.
    ''' </summary>
    Public Overrides Function DeleteInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As System.DateTime) As Integer
        Throw New System.NotSupportedException()
    End Function

    Public Overloads Overrides Function DeleteProfiles(ByVal usernames() As String) As Integer
        Throw New System.NotSupportedException()
    End Function

    Public Overloads Overrides Function DeleteProfiles(ByVal profiles As ProfileInfoCollection) As Integer
        Throw New System.NotSupportedException()
    End Function

    Public Overrides Function FindInactiveProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal userInactiveSinceDate As System.DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New System.NotSupportedException()
    End Function

    Public Overrides Function FindProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New System.NotSupportedException()
    End Function


    Public Overrides Function GetAllInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As System.DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New System.NotSupportedException()
    End Function

    Public Overrides Function GetAllProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New System.NotSupportedException()
    End Function

    Public Overrides Function GetNumberOfInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As System.DateTime) As Integer
        Throw New System.NotSupportedException()
    End Function
End Class

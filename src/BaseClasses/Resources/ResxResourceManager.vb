Imports System.Globalization
Imports System.Collections.Generic
Imports System.Resources
Imports System.Security.Permissions
Imports System.IO

Namespace BaseClasses.Resources
<Serializable()> _
Public Class ResxResourceManager
    Inherits System.Resources.ResourceManager

#Region " Public Methods and Constructors  "

    ''' <summary>
    ''' Returns a ResourceManager which searches a directory 
    ''' tree based on an instance of Type.
    ''' </summary>
    ''' <param name="baseName">Base name for the ResourceManager to search for</param>
    ''' <param name="resourceDir">Folder in which the Resource directory resides</param>
    ''' <param name="usingResourceSet">Override Type of ResourceSet to use for all lookups</param>
    Public Shared Shadows Function Create(ByVal baseName As String, ByVal resourceDir As String, ByVal usingResourceSet As Type) As ResourceManager
        ' The constructor is private, so this is the only way to build the manager. A Nothing type
        ' defaults to ResXResourceSet.
        Dim tReturn As ResourceManager

        If IsNothing(usingResourceSet) Then
            Try
                usingResourceSet = GetType(System.Resources.ResXResourceSet)
            Catch
                '221:Could not determine the ResourceSet type, default to null
            End Try
        End If

        tReturn = New ResxResourceManager(baseName, resourceDir, usingResourceSet)

        Return tReturn
    End Function

#End Region

#Region " Inernals "

    Private _ResourceDir As String
    Private _ResourceSetType As Type

    Private Sub New(ByVal baseName As String, ByVal resourceDir As String, ByVal usingResourceSet As Type)
        ' The base constructor runs before the checks. baseName and resourceDir must not be
        ' Nothing.
        MyBase.New(usingResourceSet)
        _ResourceSetType = usingResourceSet
        If IsNothing(baseName) Then
            Throw New ArgumentNullException("baseName")
        End If
        If IsNothing(resourceDir) Then
            Throw New ArgumentNullException("resourceDir")
        End If
        Me.BaseNameField = baseName
        Me._ResourceDir = resourceDir
    End Sub

    'Assumes baseName is not Nothing or "", is okay
    Private Function FindResourceFile(ByVal culture As CultureInfo) As String

        Dim tFileName As String = Me.GetResourceFileName(culture)

        ' _ResourceDir is searched first. After that the bare name resolves against the current
        ' working directory, and Nothing means neither path exists.
        If Not _ResourceDir Is Nothing Then
            'Look in resourceDir
            Dim tResourceFileName As String
            tResourceFileName = Path.Combine(_ResourceDir, tFileName)
            If File.Exists(tResourceFileName) Then
                Return tResourceFileName
            End If
        End If

        'Look in project folder on disk
        If File.Exists(tFileName) Then
            Return tFileName
        End If

        Return Nothing

    End Function ' findResourceFile

    ' Given a CultureInfo, find the name of the .resources file.  
    ' This serves two purposes - first, to find the resource file,
    ' and secondly to compute a ResourceSet key from the filename.
    Protected Overrides Function GetResourceFileName(ByVal culture As CultureInfo) As String

        ' NB This cannot be lower case.

        Dim sResourceFile As String = MyBase.GetResourceFileName(culture)

        ' Swaps the ".resources" suffix for ".resx". For example, "Strings.fr-FR.resources"
        ' becomes "Strings.fr-FR.resx". Names no longer than the suffix pass through unchanged.
        If Len(sResourceFile) > Len(".resources") Then
            sResourceFile = sResourceFile.Substring(0, sResourceFile.Length - ".resources".Length)
            sResourceFile &= ".resx"
        End If

        Return sResourceFile

    End Function ' getResourceFileName

    Protected Overrides Function InternalGetResourceSet(ByVal culture As CultureInfo, ByVal createIfNotExists As Boolean, ByVal tryParents As Boolean) As ResourceSet

        ' A culture already cached returns without touching the disk.
        Dim tReturn As ResourceSet = ResourceSets(culture)

        If Not IsNothing(tReturn) Then
            Return tReturn 'already in dictionary, return it
        End If

        Dim tParentCulture As CultureInfo

        ' File IO permission is asserted so the disk probing below can run when callers have less
        ' permission.
        Call New FileIOPermission(PermissionState.Unrestricted).Assert()

        Dim tResourceFile As String = Me.FindResourceFile(culture)

        If Not IsNothing(tResourceFile) Then
            tReturn = Me.CreateResourceSet(tResourceFile)
            If Not IsNothing(tReturn) Then
                ResourceSets.Add(culture, tReturn)
            End If
            Return tReturn
        Else ' !hasResource
            If tryParents Then
                ' With tryParents, reaching InvariantCulture without a file throws instead of
                ' returning Nothing.
                If culture.Equals(CultureInfo.InvariantCulture) Then
                    ' We've hit the top of the culture tree without finding resources!
                    Throw New MissingManifestResourceException()
                Else
                    ' Probing walks up the culture tree, for example fr-FR to fr to invariant. A
                    ' parent's set is also cached under the child culture, so the next lookup hits
                    ' the cache.
                    tParentCulture = culture.Parent

                    'if nothing is found at one level, 
                    'we probe deeper using the parent.  
                    tReturn = Me.InternalGetResourceSet(tParentCulture, createIfNotExists, tryParents)
                    If Not IsNothing(tReturn) Then
                        ResourceSets.Add(culture, tReturn)
                    End If
                End If
            End If
            Return tReturn
        End If
    End Function ' InternalGetResourceSet

    Private Function CreateResourceSet(ByVal file As String) As ResourceSet
        ' A custom ResourceSet type needs a public constructor that takes the file path. If it has
        ' none, the MissingMethodException is rethrown as InvalidOperationException.
        If IsNothing(_ResourceSetType) Then
            Return New ResXResourceSet(file)
        Else
            Dim oArgs() As Object = New Object() {file}
            Try
                Dim tReturn As ResourceSet = CType(Activator.CreateInstance(_ResourceSetType, oArgs), ResourceSet)
                Return tReturn
            Catch oException As MissingMethodException
                Throw New InvalidOperationException("Bad ResourceSet Type", oException)
            End Try
        End If
    End Function ' CreateResourceSet

#End Region

End Class

End Namespace

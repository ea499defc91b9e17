Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Class SQL

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CitrixFileshareTester.SQL", GetType(SQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property AllFileSharingServers() As String
            Get
                Return ResourceManager.GetString("AllFileSharingServers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CASEDIARYFetchAttachments() As String
            Get
                Return ResourceManager.GetString("CASEDIARYFetchAttachments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CopyDocsToDocFolder() As String
            Get
                Return ResourceManager.GetString("CopyDocsToDocFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CopyServiceDiaryStep() As String
            Get
                Return ResourceManager.GetString("CopyServiceDiaryStep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateDefaultServiceDiaryStep() As String
            Get
                Return ResourceManager.GetString("CreateDefaultServiceDiaryStep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateDiaryAttachment() As String
            Get
                Return ResourceManager.GetString("CreateDiaryAttachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DATFolders() As String
            Get
                Return ResourceManager.GetString("DATFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteDiaryAttachment() As String
            Get
                Return ResourceManager.GetString("DeleteDiaryAttachment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteDocumentVersion() As String
            Get
                Return ResourceManager.GetString("DeleteDocumentVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingAddServer() As String
            Get
                Return ResourceManager.GetString("FileSharingAddServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingDocumentInfo() As String
            Get
                Return ResourceManager.GetString("FileSharingDocumentInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetAllMatterFolders() As String
            Get
                Return ResourceManager.GetString("FileSharingGetAllMatterFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetClientFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingGetClientFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetFolderMappings() As String
            Get
                Return ResourceManager.GetString("FileSharingGetFolderMappings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetFSDocument() As String
            Get
                Return ResourceManager.GetString("FileSharingGetFSDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetMatterFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingGetMatterFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetRootFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingGetRootFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingGetServer() As String
            Get
                Return ResourceManager.GetString("FileSharingGetServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingHandlerConnections() As String
            Get
                Return ResourceManager.GetString("FileSharingHandlerConnections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingSaveClientFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingSaveClientFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingSaveDocFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingSaveDocFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingSaveFSDocument() As String
            Get
                Return ResourceManager.GetString("FileSharingSaveFSDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingSaveMatterFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingSaveMatterFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileSharingSaveRootFolder() As String
            Get
                Return ResourceManager.GetString("FileSharingSaveRootFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Folders() As String
            Get
                Return ResourceManager.GetString("Folders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetConfigurationSettings() As String
            Get
                Return ResourceManager.GetString("GetConfigurationSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDiaryAttachmentForCopy() As String
            Get
                Return ResourceManager.GetString("GetDiaryAttachmentForCopy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDocumentsIM() As String
            Get
                Return ResourceManager.GetString("GetDocumentsIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFileShareDocumentID() As String
            Get
                Return ResourceManager.GetString("GetFileShareDocumentID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFSSMattersToRefresh() As String
            Get
                Return ResourceManager.GetString("GetFSSMattersToRefresh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetIManageMatterAndClientNumber() As String
            Get
                Return ResourceManager.GetString("GetIManageMatterAndClientNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetIManageMatterReference() As String
            Get
                Return ResourceManager.GetString("GetIManageMatterReference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetMatterForRecentlyAccessedShareFolder() As String
            Get
                Return ResourceManager.GetString("GetMatterForRecentlyAccessedShareFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetNextDocumentVersion() As String
            Get
                Return ResourceManager.GetString("GetNextDocumentVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetSettings() As String
            Get
                Return ResourceManager.GetString("GetSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IMGetDocInfo() As String
            Get
                Return ResourceManager.GetString("IMGetDocInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IsFileInSystem() As String
            Get
                Return ResourceManager.GetString("IsFileInSystem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ListIManageClassFolders() As String
            Get
                Return ResourceManager.GetString("ListIManageClassFolders", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ListIManageClassReferences() As String
            Get
                Return ResourceManager.GetString("ListIManageClassReferences", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveDocsFromDocFolder() As String
            Get
                Return ResourceManager.GetString("RemoveDocsFromDocFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetDocVersioningDate() As String
            Get
                Return ResourceManager.GetString("SetDocVersioningDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetSettings() As String
            Get
                Return ResourceManager.GetString("SetSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetUserSettings() As String
            Get
                Return ResourceManager.GetString("SetUserSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StoreIMTrackRef() As String
            Get
                Return ResourceManager.GetString("StoreIMTrackRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateIManageMatterCode() As String
            Get
                Return ResourceManager.GetString("UpdateIManageMatterCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WasFileDeleted() As String
            Get
                Return ResourceManager.GetString("WasFileDeleted", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

/*
 * Adds public completion events to the partial VimService SOAP client, which derives from
 * SoapHttpClientProtocol. There is one event per remote operation, and each has its own handler
 * delegate type, so subscribers get a signature specific to that operation. These declarations
 * only provide points to subscribe to: they hold no state beyond each event's list of handlers.
 */
namespace VimApi {
    using System.Xml.Serialization;
    using System.Web.Services.Protocols;
    using System.Web.Services;

    public partial class VimService : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <summary>
        /// Every event here is field-like, so the compiler supplies add and remove accessors and a
        /// backing delegate that stays null until the first handler subscribes. Adding the same
        /// handler twice makes it run twice, and one removal leaves the other copy attached.
        /// </summary>
        public event ApplyHostConfig_TaskCompletedEventHandler ApplyHostConfig_TaskCompleted;
        
        public event GenerateConfigTaskListCompletedEventHandler GenerateConfigTaskListCompleted;
        
        public event GenerateHostProfileTaskList_TaskCompletedEventHandler GenerateHostProfileTaskList_TaskCompleted;
        
        public event QueryHostProfileMetadataCompletedEventHandler QueryHostProfileMetadataCompleted;
        
        public event QueryProfileStructureCompletedEventHandler QueryProfileStructureCompleted;
        
        public event CreateDefaultProfileCompletedEventHandler CreateDefaultProfileCompleted;
        
        public event UpdateAnswerFile_TaskCompletedEventHandler UpdateAnswerFile_TaskCompleted;
        
        public event RetrieveAnswerFileCompletedEventHandler RetrieveAnswerFileCompleted;
        
        public event RetrieveAnswerFileForProfileCompletedEventHandler RetrieveAnswerFileForProfileCompleted;
        
        public event ExportAnswerFile_TaskCompletedEventHandler ExportAnswerFile_TaskCompleted;
        
        public event CheckAnswerFileStatus_TaskCompletedEventHandler CheckAnswerFileStatus_TaskCompleted;
        
        public event QueryAnswerFileStatusCompletedEventHandler QueryAnswerFileStatusCompleted;
        
        /// <summary>
        /// A delegate of one handler type cannot be attached to another event here, because every
        /// event uses a distinct delegate type. The same method can still subscribe to several
        /// events if its signature fits each delegate.
        /// </summary>
        public event RemoveScheduledTaskCompletedEventHandler RemoveScheduledTaskCompleted;
        
        public event ReconfigureScheduledTaskCompletedEventHandler ReconfigureScheduledTaskCompleted;
        
        public event RunScheduledTaskCompletedEventHandler RunScheduledTaskCompleted;
        
        public event CreateScheduledTaskCompletedEventHandler CreateScheduledTaskCompleted;
        
        public event RetrieveEntityScheduledTaskCompletedEventHandler RetrieveEntityScheduledTaskCompleted;
        
        public event CreateObjectScheduledTaskCompletedEventHandler CreateObjectScheduledTaskCompleted;
        
        public event RetrieveObjectScheduledTaskCompletedEventHandler RetrieveObjectScheduledTaskCompleted;
        
        public event OpenInventoryViewFolderCompletedEventHandler OpenInventoryViewFolderCompleted;
        
        public event CloseInventoryViewFolderCompletedEventHandler CloseInventoryViewFolderCompleted;
        
        public event ModifyListViewCompletedEventHandler ModifyListViewCompleted;
        
        public event ResetListViewCompletedEventHandler ResetListViewCompleted;
        
        public event ResetListViewFromViewCompletedEventHandler ResetListViewFromViewCompleted;
        
        public event DestroyViewCompletedEventHandler DestroyViewCompleted;
        
        public event CreateInventoryViewCompletedEventHandler CreateInventoryViewCompleted;
    }
}

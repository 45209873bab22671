// Stand-in for the FNCClient11Lib COM interop assembly: the update-notification agent's
// interfaces, as the installer parts call them. The parts create the agent's objects through COM
// (Activator.CreateInstance of the agent's CLSIDs); without the agent installed that creation
// fails and the parts report it, so no implementation stands behind these interfaces.
namespace FNCClient11Lib
{
    public interface USAgent
    {
        string GetNotificationServerURL(string productId);

        void SetNotificationServerURL(string productId, string url);

        bool IsConnectedToNotificationServer(string productId);

        bool IsServiceEnabled(string productId);

        void EnableService(string productId, bool enable);

        void Register(string productId, string productVersion, LanguageCode language, string serialNumber, string profileName, bool enable, string reserved);

        NotificationCollection GetNotificationCollection(string productId);
    }

    public interface NotificationCollection
    {
        int Count { get; }

        object this[int index] { get; }
    }

    public interface Notification
    {
        string GetProperty(NotificationProperty property);

        void CancelUpdate();
    }

    public interface INotification6 : Notification
    {
    }

    public interface InstrumentationMgr
    {
        void LogTransaction(string productId, string group, string action, TStage stage, string value);

        void UploadTransactions(string productId);
    }

    public interface ProfileMgr
    {
        void AddGroup(string productId, string groupName);

        void SetValue(string productId, string groupName, string propertyName, string propertyValue);

        void UploadCollection(string productId);
    }
}

using ValteMex.Orion.Core.Common.Indications;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.Common.Notification
{
	/// <summary>
	/// Publishes indications on the Orion indication bus.
	/// </summary>
	public interface IIndicationPublisher
	{
		void ReportIndication(IIndication indication);
	}

	/// <summary>
	/// Keeps the notification that tells the user new virtualization servers were found.
	/// </summary>
	public interface INotificationsManager
	{
		void UpdateNewNodesFoundNotification(int count, VirtualizationPlatform platform);
	}
}

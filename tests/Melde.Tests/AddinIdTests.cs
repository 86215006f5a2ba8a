using UCClient;
using UCClient.Interfaces;
using Xunit;

namespace Melde.Tests
{
	/// <summary>The program registers each device it loads under the Id its configuration carries
	/// (UCClientUi.LoadDevices); the address book and an inbound call's lookup go through every one.</summary>
	public class AddinIdTests
	{
		[Fact]
		public void EachAddinKeepsTheIdOfItsConfiguration()
		{
			IDeviceContacts a = new addinMeldeRo.Batchbook(), b = new addinMeldeRo.Highrise();
			a.Initialize(new dbPacket("Configuration", "Id=CRM1"));
			b.Initialize(new dbPacket("Configuration", "Id=CRM2"));
			AccountManagementGlobal.Register(a);
			AccountManagementGlobal.Register(b);
			try
			{
				Assert.Same(a, new AccountManagement("IDeviceContacts")["CRM1"]);
				Assert.Same(b, new AccountManagement("IDeviceContacts")["CRM2"]);
			}
			finally
			{
				AccountManagementGlobal.Unregister(a);
				AccountManagementGlobal.Unregister(b);
			}
		}
	}
}

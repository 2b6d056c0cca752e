// Stand-in for the cloud sign-in service's client (KHAzureAuthentication), which the program asks
// whether an IP address that the cloud database refused may be let in. The service is not part of
// this repository: the stand-in authorises no address, so a refused address stays refused.
namespace KHAzureAuthentication {
	public static class Keyhouse365Authentication {
		public static bool AuthenticateIPAddress(string ipAddress) {
			return false;
		}
	}
}

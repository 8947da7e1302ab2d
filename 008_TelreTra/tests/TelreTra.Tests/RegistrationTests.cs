using TelreTra;
using Xunit;

public class RegistrationTests
{
    // The address is never reached: a key that does not match is refused before any server call.
    const string strServer = "http://127.0.0.1:9/";

    [Fact]
    public void EmptyOrWrongKeyIsRefused()
    {
        Assert.False(RegistrationHelper.IsValidRegistrationKey("N0CALL", "", strServer));
        Assert.False(RegistrationHelper.IsValidRegistrationKey("N0CALL", "NOT-A-KEY", strServer));
        Assert.False(RegistrationHelper.IsValidTortatraExpressRegistrationKey("N0CALL", null, strServer));
        Assert.False(RegistrationHelper.IsValidTortatraExpressRegistrationKey("N0CALL", "NOT-A-KEY", strServer, false));
        Assert.False(RegistrationHelper.IsValidV4RegistrationKey("N0CALL", "NOT-A-KEY", strServer, false));
        Assert.False(RegistrationHelper.IsValidWinmorKey("N0CALL", "NOT-A-KEY", strServer));
    }
}

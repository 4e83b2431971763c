using RenleTro;
using Xunit;

public class EncryptionTests
{
    [Fact]
    public void DecryptGivesBackWhatEncryptWroteWithTheSamePassword()
    {
        string sealedText = Encryption.Encrypt("folio 00001234", "clave");

        Assert.NotEqual("folio 00001234", sealedText);
        Assert.Equal("folio 00001234", Encryption.Decrypt(sealedText, "clave"));
    }
}

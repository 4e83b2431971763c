/*
 * Round-trips plain and accented text through Encryption.Encrypt and Decrypt with one password,
 * expecting changed text and then the original back.
 */
using RenleTro;
using Xunit;

public class EncryptionTests
{
    [Theory]
    [InlineData("folio 00001234")]
    [InlineData("Peña, Mérida")]
    public void DecryptGivesBackWhatEncryptWroteWithTheSamePassword(string text)
    {
        string sealedText = Encryption.Encrypt(text, "clave");

        Assert.NotEqual(text, sealedText);
        Assert.Equal(text, Encryption.Decrypt(sealedText, "clave"));
    }
}

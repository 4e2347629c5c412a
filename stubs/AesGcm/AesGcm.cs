// Stand-in for System.Security.Cryptography.AesGcm, which net48 lacks (and whose
// Microsoft.Bcl.Cryptography port needs BCrypt.dll, absent under Mono). Only the members that
// ResourceCodec calls; the GCM work is BouncyCastle's. Output is byte-identical with .NET's AesGcm.
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Engines;

namespace TxnFlow.Resources;

internal sealed class AesGcm : IDisposable
{
    readonly byte[] _key;
    readonly int _tagBits;

    public AesGcm(byte[] key, int tagSizeInBytes)
    {
        _key = key;
        _tagBits = tagSizeInBytes * 8;
    }

    public void Encrypt(byte[] nonce, byte[] plaintext, byte[] ciphertext, byte[] tag, byte[] associatedData)
    {
        var sealedData = Run(true, nonce, plaintext, associatedData);
        Buffer.BlockCopy(sealedData, 0, ciphertext, 0, ciphertext.Length);
        Buffer.BlockCopy(sealedData, ciphertext.Length, tag, 0, tag.Length);
    }

    public void Decrypt(byte[] nonce, byte[] ciphertext, byte[] tag, byte[] plaintext, byte[] associatedData)
    {
        var input = new byte[ciphertext.Length + tag.Length];
        Buffer.BlockCopy(ciphertext, 0, input, 0, ciphertext.Length);
        Buffer.BlockCopy(tag, 0, input, ciphertext.Length, tag.Length);
        // Throws InvalidCipherTextException when the tag does not match.
        var plain = Run(false, nonce, input, associatedData);
        Buffer.BlockCopy(plain, 0, plaintext, 0, plaintext.Length);
    }

    byte[] Run(bool forEncryption, byte[] nonce, byte[] input, byte[] associatedData)
    {
        var cipher = new GcmBlockCipher(new AesEngine());
        cipher.Init(forEncryption, new AeadParameters(new KeyParameter(_key), _tagBits, nonce, associatedData));
        var output = new byte[cipher.GetOutputSize(input.Length)];
        var n = cipher.ProcessBytes(input, 0, input.Length, output, 0);
        cipher.DoFinal(output, n);
        return output;
    }

    public void Dispose() { }
}

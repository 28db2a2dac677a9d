// Stands in for SpreadsheetGear: writes a password-encrypted xlsx (the file format's agile encryption, AES-256 and SHA-512),
// which NPOI 2.7.2 reads but cannot write.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using NPOI.POIFS.FileSystem;

namespace SpreadsheetGear.NpoiBacked
{
    internal static class Encryption
    {
        private const int SpinCount = 100000, KeyBytes = 32, BlockSize = 16, SaltSize = 16, HashSize = 64, Segment = 4096;
        private static readonly byte[] VerifierInputBlock = { 0xfe, 0xa7, 0xd2, 0x76, 0x3b, 0x4b, 0x9e, 0x79 };
        private static readonly byte[] VerifierValueBlock = { 0xd7, 0xaa, 0x0f, 0x6d, 0x30, 0x61, 0x34, 0x4e };
        private static readonly byte[] KeyValueBlock = { 0x14, 0x6e, 0x0b, 0xe7, 0xab, 0xac, 0xd0, 0xd6 };
        private static readonly byte[] HmacKeyBlock = { 0x5f, 0xb2, 0xad, 0x01, 0x0c, 0xb9, 0xe1, 0xf6 };
        private static readonly byte[] HmacValueBlock = { 0xa0, 0x67, 0x7f, 0x02, 0xb2, 0x2c, 0x84, 0x33 };

        private static byte[] Random(int n)
        {
            var b = new byte[n];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(b);
            return b;
        }

        private static byte[] Sha512(params byte[][] parts)
        {
            using (var h = SHA512.Create())
            {
                foreach (var p in parts) h.TransformBlock(p, 0, p.Length, null, 0);
                h.TransformFinalBlock(new byte[0], 0, 0);
                return h.Hash;
            }
        }

        private static byte[] Fit(byte[] b, int n, byte pad)
        {
            var r = new byte[n];
            for (int i = 0; i < n; i++) r[i] = i < b.Length ? b[i] : pad;
            return r;
        }

        private static byte[] Aes(byte[] key, byte[] iv, byte[] data)
        {
            using (var aes = System.Security.Cryptography.Aes.Create())
            {
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.None;
                aes.Key = key;
                aes.IV = iv;
                var padded = Fit(data, (data.Length + BlockSize - 1) / BlockSize * BlockSize, 0);
                using (var enc = aes.CreateEncryptor()) return enc.TransformFinalBlock(padded, 0, padded.Length);
            }
        }

        public static byte[] Encrypt(byte[] package, string password)
        {
            byte[] keySalt = Random(SaltSize), passwordSalt = Random(SaltSize), secret = Random(KeyBytes);
            // the key that the password gives
            byte[] h = Sha512(passwordSalt, Encoding.Unicode.GetBytes(password));
            for (int i = 0; i < SpinCount; i++) h = Sha512(BitConverter.GetBytes(i), h);
            byte[] PasswordKey(byte[] block) => Fit(Sha512(h, block), KeyBytes, 0x36);
            byte[] verifierInput = Random(SaltSize);
            byte[] encVerifierInput = Aes(PasswordKey(VerifierInputBlock), passwordSalt, verifierInput);
            byte[] encVerifierValue = Aes(PasswordKey(VerifierValueBlock), passwordSalt, Sha512(verifierInput));
            byte[] encKeyValue = Aes(PasswordKey(KeyValueBlock), passwordSalt, secret);
            // the package, in segments
            var data = new MemoryStream();
            data.Write(BitConverter.GetBytes((long)package.Length), 0, 8);
            for (int i = 0, offset = 0; offset < package.Length; i++, offset += Segment)
            {
                var chunk = new byte[Math.Min(Segment, package.Length - offset)];
                Buffer.BlockCopy(package, offset, chunk, 0, chunk.Length);
                var enc = Aes(secret, Fit(Sha512(keySalt, BitConverter.GetBytes(i)), BlockSize, 0), chunk);
                data.Write(enc, 0, enc.Length);
            }
            byte[] encryptedPackage = data.ToArray();
            byte[] hmacKey = Random(HashSize);
            byte[] hmacValue;
            using (var hmac = new HMACSHA512(hmacKey)) hmacValue = hmac.ComputeHash(encryptedPackage);
            byte[] encHmacKey = Aes(secret, Fit(Sha512(keySalt, HmacKeyBlock), BlockSize, 0), hmacKey);
            byte[] encHmacValue = Aes(secret, Fit(Sha512(keySalt, HmacValueBlock), BlockSize, 0), hmacValue);
            string B(byte[] b) => Convert.ToBase64String(b);
            const string Params = "saltSize=\"16\" blockSize=\"16\" keyBits=\"256\" hashSize=\"64\" cipherAlgorithm=\"AES\" cipherChaining=\"ChainingModeCBC\" hashAlgorithm=\"SHA512\"";
            string xml = "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n" +
                "<encryption xmlns=\"http://schemas.microsoft.com/office/2006/encryption\" xmlns:p=\"http://schemas.microsoft.com/office/2006/keyEncryptor/password\">" +
                "<keyData " + Params + " saltValue=\"" + B(keySalt) + "\"/>" +
                "<dataIntegrity encryptedHmacKey=\"" + B(encHmacKey) + "\" encryptedHmacValue=\"" + B(encHmacValue) + "\"/>" +
                "<keyEncryptors><keyEncryptor uri=\"http://schemas.microsoft.com/office/2006/keyEncryptor/password\">" +
                "<p:encryptedKey spinCount=\"" + SpinCount + "\" " + Params + " saltValue=\"" + B(passwordSalt) + "\" encryptedVerifierHashInput=\"" + B(encVerifierInput) +
                "\" encryptedVerifierHashValue=\"" + B(encVerifierValue) + "\" encryptedKeyValue=\"" + B(encKeyValue) + "\"/>" +
                "</keyEncryptor></keyEncryptors></encryption>";
            var info = new MemoryStream();
            info.Write(new byte[] { 4, 0, 4, 0, 0x40, 0, 0, 0 }, 0, 8);
            var x = Encoding.UTF8.GetBytes(xml);
            info.Write(x, 0, x.Length);
            var fs = new POIFSFileSystem();
            fs.CreateDocument(new MemoryStream(info.ToArray()), "EncryptionInfo");
            fs.CreateDocument(new MemoryStream(encryptedPackage), "EncryptedPackage");
            var output = new MemoryStream();
            fs.WriteFileSystem(output);
            return output.ToArray();
        }
    }
}

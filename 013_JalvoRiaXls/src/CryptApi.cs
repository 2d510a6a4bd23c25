using System;
using System.Security.Cryptography;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// パスワード付きブック (FILEPASS 0x002F) の暗号の解除
    /// XOR 難読化、RC4、CryptoAPI RC4 ([MS-OFFCRYPTO] 2.3.5 - 2.3.7, [MS-XLS] 2.2.9 - 2.2.10)
    /// </summary>
    internal class CryptApi
    {
        /// <summary>FILEPASS を読んで復号が有効になったかどうか (StreamDecrypt または XOR の準備で true)</summary>
        private bool isDecryptDone;

        /// <summary>パスワードが無いときに Excel が使うパスワード</summary>
        private const string DefaultPassword = "VelvetSweatshop";
        /// <summary>RC4 の鍵を作り直すブロックの大きさ</summary>
        private const int BlockSize = 1024;

        private string password = DefaultPassword;
        /// <summary>0: XOR, 1: RC4</summary>
        private ushort encryptionType;
        /// <summary>CryptoAPI RC4 かどうか (false は RC4 version 1.1)</summary>
        private bool isCryptoApi;
        private XorInfo xorInfo;
        private EncryptInfo encryptInfo;
        /// <summary>鍵の元になるハッシュ (RC4: MD5 の先頭 5 バイト, CryptoAPI: SHA-1 の H0)</summary>
        private HashInfo baseHash;
        /// <summary>ストリーム全体 (StreamDecrypt の後は復号済み)</summary>
        private byte[] streamBuffer;
        /// <summary>XOR で最後に復号したレコードデータの位置 (同じレコードを二度解除しないため)</summary>
        private long lastXorPos = -1;

        /// <summary>
        /// ブックを開くパスワードを設定します (FILEPASS を読む前に XlsBookData が呼びます)
        /// </summary>
        internal void SetPassword(string password)
        {
            // Null or empty falls back to DefaultPassword, so password is never empty; XorKey
            // indexes InitialCode by pass.Length - 1 and depends on at least one byte.
            this.password = string.IsNullOrEmpty(password) ? DefaultPassword : password;
        }

        /// <summary>
        /// FILEPASS の内容を取り込みます
        /// </summary>
        /// <param name="type">wEncryptionType (0: XOR, 1: RC4)</param>
        /// <param name="data">レコードデータ</param>
        /// <param name="offset">wEncryptionType の次の位置</param>
        /// <param name="length">offset からの長さ</param>
        internal bool SetEncryptInfo(ushort type, byte[] data, int offset, int length)
        {
            // Each call starts from a clean state: an earlier buffer, XOR position and enabled
            // flag are discarded, so CheckPassword has to succeed again before anything is
            // decoded.
            isDecryptDone = false;
            lastXorPos = -1;
            streamBuffer = null;
            encryptionType = type;
            if (type == 0)
            {
                // XOR needs the two 16-bit fields, key first and then the verifier, so at least 4
                // bytes.
                if (length < 4) return false;
                xorInfo = new XorInfo();
                xorInfo.encryptKey = XlsBitConverter.ToUInt16(data, offset);
                xorInfo.hashKey = XlsBitConverter.ToUInt16(data, offset + 2);
                return true;
            }
            // Any type other than 0 or 1, or fewer than 4 bytes for the version pair, is rejected.
            if (type != 1 || length < 4) return false;

            EncryptInfo info = new EncryptInfo();
            info.versionMajor = XlsBitConverter.ToUInt16(data, offset);
            info.versionMinor = XlsBitConverter.ToUInt16(data, offset + 2);
            int p = offset + 4;
            int end = offset + length;
            if (info.versionMajor == 1 && info.versionMinor == 1)
            {
                // RC4 encryption header: Salt, EncryptedVerifier, EncryptedVerifierHash (各 16 バイト)
                if (length < 4 + 48) return false;
                info.saltlen = 16;
                info.hashlen = 16;
                info.salt = Slice(data, p, 16);
                info.EncryptedVerifier = Slice(data, p + 16, 16);
                info.EncryptedVerifierHash = Slice(data, p + 32, 16);
                isCryptoApi = false;
            }
            else if (info.versionMajor >= 2 && info.versionMajor <= 4 && info.versionMinor == 2)
            {
                // RC4 CryptoAPI encryption header: Flags, HeaderSize, EncryptionHeader, EncryptionVerifier
                if (length < 4 + 8 + 32) return false;
                info.flgs = XlsBitConverter.ToUInt32(data, p);
                info.HdrSiz = XlsBitConverter.ToUInt32(data, p + 4);
                p += 8;
                // Rejects a header smaller than its 32 fixed bytes, or one that runs past the
                // record.
                if (info.HdrSiz < 32 || p + info.HdrSiz > end) return false;
                info.flgs2 = XlsBitConverter.ToUInt32(data, p);
                info.SizeExtra = XlsBitConverter.ToUInt32(data, p + 4);
                info.AlgID = XlsBitConverter.ToUInt32(data, p + 8);
                info.AlgIDHash = XlsBitConverter.ToUInt32(data, p + 12);
                info.KeySize = XlsBitConverter.ToUInt32(data, p + 16);
                info.ProvType = XlsBitConverter.ToUInt32(data, p + 20);
                // The provider name is UTF-16 text filling HdrSiz - 32 bytes after the fixed
                // fields, with trailing NULs trimmed; a 32-byte header gives an empty name.
                info.szProviderName = Encoding.Unicode.GetString(data, p + 32, (int)info.HdrSiz - 32).TrimEnd('\0').ToCharArray();
                p += (int)info.HdrSiz;
                // A KeySize of 0 is treated as 40 bits, which BlockKey later pads to a 16-byte
                // key.
                if (info.KeySize == 0) info.KeySize = 40;
                // RC4 (0x6801) と SHA-1 (0x8004) だけ (0 は既定値)
                if ((info.AlgID != 0 && info.AlgID != 0x6801) || (info.AlgIDHash != 0 && info.AlgIDHash != 0x8004)
                    || info.KeySize < 40 || info.KeySize > 128 || info.KeySize % 8 != 0)
                {
                    return false;
                }
                // The verifier layout from p is: SaltSize (4), Salt at p+4 (16), EncryptedVerifier
                // at p+20 (16), VerifierHashSize at p+36 (4) and EncryptedVerifierHash at p+40
                // (20), so 60 bytes in all.
                if (p + 4 > end) return false;
                info.saltlen = XlsBitConverter.ToUInt32(data, p);
                if (info.saltlen != 16 || p + 4 + 16 + 16 + 4 > end) return false;
                info.salt = Slice(data, p + 4, 16);
                info.EncryptedVerifier = Slice(data, p + 20, 16);
                info.hashlen = XlsBitConverter.ToUInt32(data, p + 36);
                // Only a 20-byte verifier hash is accepted, matching the SHA-1 output compared in
                // CheckPassword.
                if (info.hashlen != 20 || p + 40 + 20 > end) return false;
                info.EncryptedVerifierHash = Slice(data, p + 40, 20);
                isCryptoApi = true;
            }
            else
            {
                return false;
            }
            encryptInfo = info;
            return true;
        }

        /// <summary>パスワードが正しいかどうか</summary>
        internal bool CheckPassword()
        {
            // For XOR, both FILEPASS values are recomputed from the password and both must match
            // before the key sequence is built.
            if (encryptionType == 0)
            {
                if (xorInfo == null) return false;
                // Only up to 15 one-byte characters take part, so a longer password is compared by
                // its first 15 characters.
                byte[] pass = XorPasswordBytes(password);
                xorInfo.password = password.ToCharArray();
                if (XorVerifier(pass) != xorInfo.hashKey || XorKey(pass) != xorInfo.encryptKey)
                {
                    return false;
                }
                // The key sequence is built from the same bytes and the verified key, and
                // BiffRecDecrypt indexes it by position modulo 16.
                xorInfo.key_seq = XorArray(pass, (ushort)xorInfo.encryptKey);
                isDecryptDone = true;
                return true;
            }
            if (encryptInfo == null) return false;

            // The RC4 paths hash the password as UTF-16LE bytes with no terminator.
            byte[] passBytes = Encoding.Unicode.GetBytes(password);
            baseHash = new HashInfo();
            if (isCryptoApi)
            {
                // The CryptoAPI base hash is SHA-1 over the salt followed by the password, 20
                // bytes.
                using (SHA1 sha1 = SHA1.Create())
                {
                    baseHash.hash = sha1.ComputeHash(Concat(encryptInfo.salt, passBytes));
                }
            }
            else
            {
                using (MD5 md5 = MD5.Create())
                {
                    byte[] h0 = md5.ComputeHash(passBytes);
                    // Version 1.1 repeats the first 5 bytes of MD5(password) and the 16-byte salt
                    // 16 times into a 336-byte buffer; the first 5 bytes of that buffer's MD5
                    // become the base hash.
                    byte[] buf = new byte[(5 + 16) * 16];
                    for (int i = 0; i < 16; i++)
                    {
                        Array.Copy(h0, 0, buf, i * 21, 5);
                        Array.Copy(encryptInfo.salt, 0, buf, i * 21 + 5, 16);
                    }
                    baseHash.hash = Slice(md5.ComputeHash(buf), 0, 5);
                }
            }
            // len is 5 for version 1.1 and 20 for CryptoAPI.
            baseHash.len = (uint)baseHash.hash.Length;

            // The verifier is checked with the block 0 key. The same Rc4 instance then runs over
            // the verifier hash, so the hash uses the keystream bytes that follow the verifier's
            // 16, and swapping the two Apply calls would fail the check.
            Rc4 rc4 = new Rc4(BlockKey(0));
            // The clones leave the stored encrypted values intact, so CheckPassword can be
            // repeated after another SetPassword.
            byte[] verifier = (byte[])encryptInfo.EncryptedVerifier.Clone();
            byte[] verifierHash = (byte[])encryptInfo.EncryptedVerifierHash.Clone();
            rc4.Apply(verifier, 0, verifier.Length);
            rc4.Apply(verifierHash, 0, verifierHash.Length);
            // The decrypted verifier is hashed with MD5 (16 bytes) or SHA-1 (20 bytes) and must
            // equal the decrypted verifier hash byte for byte; hash.Length equals the verifier
            // hash length in both branches.
            using (HashAlgorithm alg = isCryptoApi ? (HashAlgorithm)SHA1.Create() : MD5.Create())
            {
                byte[] hash = alg.ComputeHash(verifier);
                for (int i = 0; i < hash.Length; i++)
                {
                    if (hash[i] != verifierHash[i]) return false;
                }
            }
            // Unlike the XOR branch, success here leaves isDecryptDone false; it is set only when
            // StreamDecrypt finishes.
            return true;
        }

        /// <summary>XOR 難読化かどうか</summary>
        internal bool IsXOREncrypt()
        {
            return encryptionType == 0;
        }

        /// <summary>ストリーム全体の復号用バッファを確保します</summary>
        internal void allocStream(uint size)
        {
            // Replaces any earlier buffer; it must hold the whole stream so that records can be
            // addressed by their stream position.
            streamBuffer = new byte[size];
        }

        /// <summary>復号用バッファ (offset は 0 のみ使われます)</summary>
        internal byte[] pStrmp(uint offset)
        {
            return streamBuffer;
        }

        /// <summary>バッファに読み込んだストリームを復号します</summary>
        internal void StreamDecrypt()
        {
            // 1024 バイトごとに鍵を作り直し、レコードヘッダーも鍵ストリームを消費する
            for (int pos = 0, block = 0; pos < streamBuffer.Length; pos += BlockSize, block++)
            {
                // Requires a successful CheckPassword, because BlockKey reads baseHash. Each block
                // gets a fresh Rc4, so the keystream restarts at every 1024-byte boundary; e.g. a
                // 2500-byte stream is decrypted as block 0 (bytes 0-1023), block 1 (1024-2047) and
                // block 2 (2048-2499, 452 bytes).
                new Rc4(BlockKey((uint)block)).Apply(streamBuffer, pos, Math.Min(BlockSize, streamBuffer.Length - pos));
            }
            isDecryptDone = true;
        }

        /// <summary>FILEPASS を読んで復号が有効になったかどうか</summary>
        internal bool IsDecryptDone()
        {
            return isDecryptDone;
        }

        /// <summary>
        /// 読み込んだレコードデータを復号します
        /// </summary>
        /// <param name="pos">レコードデータのストリーム内の位置</param>
        /// <param name="id">レコード番号</param>
        /// <param name="len">データの長さ</param>
        /// <param name="data">データ (その場で復号します)</param>
        internal void BiffRecDecrypt(uint pos, ushort id, ushort len, byte[] data)
        {
            bool isXor = encryptionType == 0;
            if (isXor)
            {
                // 同じレコードに二度目の呼び出しがあっても元に戻さない
                if (pos == lastXorPos) return;
                // Only the most recent position is remembered, so the guard catches back-to-back
                // calls on one record only.
                lastXorPos = pos;
            }
            switch (id)
            {
                // For these records data keeps the bytes as read: XOR skips them, and for RC4 they
                // are not replaced by the buffer's RC4-processed copy.
                case 0x809: // BOF
                case 0x2F:  // FILEPASS
                case 0x194: // UsrExcl
                case 0x195: // FileLock
                case 0xE1:  // InterfaceHdr
                case 0x196: // RRDInfo
                case 0x138: // RRDHead
                    return;
            }
            // BOUNDSHEET の lbPlyPos は暗号化されない
            int start = id == 0x85 ? Math.Min(4, (int)len) : 0;
            if (isXor)
            {
                byte[] xorArray = xorInfo.key_seq;
                // The key byte depends on the byte's stream position plus len; e.g. with pos 100,
                // len 4 and i 0 the index is 104 & 0x0F = 8.
                for (int i = start; i < len; i++)
                {
                    // 暗号化は XOR の後に 5 ビット左回転なので、3 ビット左回転してから XOR する
                    data[i] = (byte)(((data[i] << 3) | (data[i] >> 5)) ^ xorArray[(pos + len + i) & 0x0F]);
                }
            }
            else if (streamBuffer != null && pos + len <= streamBuffer.Length)
            {
                // RC4 records are not decrypted here. The plain bytes are copied from the already
                // decrypted streamBuffer at the record's own position, so StreamDecrypt must have
                // run first. With no buffer, or a record running past it, data is left unchanged.
                Array.Copy(streamBuffer, pos + start, data, start, len - start);
            }
        }

        /// <summary>RC4 のブロック鍵 ([MS-OFFCRYPTO] 2.3.6.2 / 2.3.5.2)</summary>
        private byte[] BlockKey(uint block)
        {
            // The input is the base hash followed by the four bytes BitConverter gives for the
            // block number: 5 + 4 = 9 bytes for version 1.1, and 20 + 4 = 24 bytes for CryptoAPI.
            byte[] input = Concat(baseHash.hash, BitConverter.GetBytes(block));
            if (!isCryptoApi)
            {
                using (MD5 md5 = MD5.Create())
                {
                    // Version 1.1 uses the full 16-byte MD5 as the RC4 key.
                    return md5.ComputeHash(input);
                }
            }
            byte[] hfinal;
            using (SHA1 sha1 = SHA1.Create())
            {
                hfinal = sha1.ComputeHash(input);
            }
            // 40 ビットの鍵は 0 を補って 128 ビットにする
            byte[] key = new byte[encryptInfo.KeySize == 40 ? 16 : (int)encryptInfo.KeySize / 8];
            // Only the first KeySize / 8 bytes of the 20-byte SHA-1 are copied: 5 for 40 bits (the
            // other 11 stay zero), 7 for 56 bits, and 16 for 128 bits.
            Array.Copy(hfinal, key, (int)encryptInfo.KeySize / 8);
            return key;
        }

        #region XOR 難読化 ([MS-OFFCRYPTO] 2.3.7)
        /// <summary>
        /// Indexed by password length minus one, so its 15 entries cover the 15-character limit of
        /// XorPasswordBytes.
        /// </summary>
        private static readonly ushort[] InitialCode = {
            0xE1F0, 0x1D0F, 0xCC9C, 0x84C0, 0x110C, 0x0E10, 0xF1CE, 0x313E, 0x1872, 0xE139, 0xD40F, 0x84F9, 0x280C, 0xA96A, 0x4EC3
        };
        /// <summary>
        /// Has 105 entries, indices 0 to 0x68. XorKey consumes seven per character counting down
        /// from the top, so a 15-character password uses every entry.
        /// </summary>
        private static readonly ushort[] XorMatrix = {
            0xAEFC, 0x4DD9, 0x9BB2, 0x2745, 0x4E8A, 0x9D14, 0x2A09, 0x7B61, 0xF6C2, 0xFDA5, 0xEB6B, 0xC6F7, 0x9DCF, 0x2BBF,
            0x4563, 0x8AC6, 0x05AD, 0x0B5A, 0x16B4, 0x2D68, 0x5AD0, 0x0375, 0x06EA, 0x0DD4, 0x1BA8, 0x3750, 0x6EA0, 0xDD40,
            0xD849, 0xA0B3, 0x5147, 0xA28E, 0x553D, 0xAA7A, 0x44D5, 0x6F45, 0xDE8A, 0xAD35, 0x4A4B, 0x9496, 0x390D, 0x721A,
            0xEB23, 0xC667, 0x9CEF, 0x29FF, 0x53FE, 0xA7FC, 0x5FD9, 0x47D3, 0x8FA6, 0x0F6D, 0x1EDA, 0x3DB4, 0x7B68, 0xF6D0,
            0xB861, 0x60E3, 0xC1C6, 0x93AD, 0x377B, 0x6EF6, 0xDDEC, 0x45A0, 0x8B40, 0x06A1, 0x0D42, 0x1A84, 0x3508, 0x6A10,
            0xAA51, 0x4483, 0x8906, 0x022D, 0x045A, 0x08B4, 0x1168, 0x76B4, 0xED68, 0xCAF1, 0x85C3, 0x1BA7, 0x374E, 0x6E9C,
            0x3730, 0x6E60, 0xDCC0, 0xA9A1, 0x4363, 0x86C6, 0x1DAD, 0x3331, 0x6662, 0xCCC4, 0x89A9, 0x0373, 0x06E6, 0x0DCC,
            0x1021, 0x2042, 0x4084, 0x8108, 0x1231, 0x2462, 0x48C4
        };
        /// <summary>
        /// Fills the key sequence after the password bytes. It has 15 bytes because the password
        /// always supplies at least one.
        /// </summary>
        private static readonly byte[] PadArray = {
            0xBB, 0xFF, 0xFF, 0xBA, 0xFF, 0xFF, 0xB9, 0x80, 0x00, 0xBE, 0x0F, 0x00, 0xBF, 0x0F, 0x00
        };

        /// <summary>パスワードの各文字の下位バイト (0 なら上位バイト)、15 文字まで</summary>
        private static byte[] XorPasswordBytes(string password)
        {
            // Characters past the 15th are ignored; e.g. 'A' (0x0041) gives 0x41, and 0x3000,
            // whose low byte is zero, gives 0x30.
            byte[] pass = new byte[Math.Min(password.Length, 15)];
            for (int i = 0; i < pass.Length; i++)
            {
                char c = password[i];
                pass[i] = (byte)((c & 0xFF) != 0 ? c & 0xFF : c >> 8);
            }
            return pass;
        }

        /// <summary>CreateXorKey_Method1</summary>
        private static ushort XorKey(byte[] pass)
        {
            // Starts from the InitialCode entry for this length and walks the characters from last
            // to first.
            int key = InitialCode[pass.Length - 1];
            int element = 0x68;
            for (int n = pass.Length - 1; n >= 0; n--)
            {
                int c = pass[n];
                // Each character contributes its seven low bits, tested from bit 6 downward by
                // shifting left. Each set bit XORs in the matrix entry at element, and element
                // drops by one per bit whether or not the bit is set.
                for (int bit = 0; bit < 7; bit++, element--, c <<= 1)
                {
                    if ((c & 0x40) != 0) key ^= XorMatrix[element];
                }
            }
            return (ushort)key;
        }

        /// <summary>CreatePasswordVerifier_Method1</summary>
        private static ushort XorVerifier(byte[] pass)
        {
            int verifier = 0;
            // Processes the characters from last to first and then the length itself (n == 0),
            // each step rotating a 15-bit value left by one and XORing in the byte. E.g. for one
            // character 0x41: after n=1 the value is 0x41, and n=0 rotates it to 0x82 and XORs 1,
            // giving 0x83 before the final XOR.
            for (int n = pass.Length; n >= 0; n--)
            {
                int b = n == 0 ? pass.Length : pass[n - 1];
                verifier = ((verifier >> 14) & 1) | ((verifier << 1) & 0x7FFF);
                verifier ^= b;
            }
            return (ushort)(verifier ^ 0xCE4B);
        }

        /// <summary>16 バイトの XorArray (パスワードと詰め物を鍵と XOR して Excel の回転量 2 で左回転)</summary>
        private static byte[] XorArray(byte[] pass, ushort key)
        {
            byte[] array = new byte[16];
            // Password bytes come first, then the first 16 - pass.Length bytes of PadArray; e.g. a
            // 3-byte password takes 13 pad bytes.
            Array.Copy(pass, array, pass.Length);
            Array.Copy(PadArray, 0, array, pass.Length, 16 - pass.Length);
            for (int i = 0; i < 16; i++)
            {
                // Even positions use the key's low byte and odd positions its high byte; the
                // result is rotated left by 2 within the byte, e.g. 0xC1 becomes 0x07.
                int value = array[i] ^ ((i & 1) == 0 ? key & 0xFF : key >> 8);
                array[i] = (byte)((value << 2) | (value >> 6));
            }
            return array;
        }
        #endregion

        /// <summary>
        /// Copies length bytes into a new array; SetEncryptInfo checks the bounds before each call.
        /// </summary>
        private static byte[] Slice(byte[] data, int offset, int length)
        {
            byte[] result = new byte[length];
            Array.Copy(data, offset, result, 0, length);
            return result;
        }

        private static byte[] Concat(byte[] a, byte[] b)
        {
            byte[] result = new byte[a.Length + b.Length];
            Array.Copy(a, result, a.Length);
            Array.Copy(b, 0, result, a.Length, b.Length);
            return result;
        }

        /// <summary>RC4 (鍵ストリームをデータに XOR します)</summary>
        private class Rc4
        {
            /// <summary>
            /// The permutation and the two indexes persist across Apply calls, so consecutive calls
            /// continue one keystream.
            /// </summary>
            private readonly byte[] s = new byte[256];
            private int i, j;

            internal Rc4(byte[] key)
            {
                // Key scheduling starts from the identity permutation, then makes 256 swaps driven
                // by the key bytes repeated cyclically; e.g. a 16-byte key is cycled 16 times.
                for (int n = 0; n < 256; n++) s[n] = (byte)n;
                for (int n = 0, m = 0; n < 256; n++)
                {
                    m = (m + s[n] + key[n % key.Length]) & 0xFF;
                    byte t = s[n]; s[n] = s[m]; s[m] = t;
                }
            }

            internal void Apply(byte[] buf, int offset, int count)
            {
                // Each byte advances i, updates j, swaps the two state bytes and XORs the selected
                // state byte into buf, so encrypting and decrypting are the same operation.
                for (int n = offset; n < offset + count; n++)
                {
                    i = (i + 1) & 0xFF;
                    j = (j + s[i]) & 0xFF;
                    byte t = s[i]; s[i] = s[j]; s[j] = t;
                    buf[n] ^= s[(s[i] + s[j]) & 0xFF];
                }
            }
        }
    }
}

/*
 * Holds a plain licence record type and a static helper class for Shift_JIS text, whole-file reads
 * and writes, BinaryFormatter cloning and path splitting. The text helpers convert between strings
 * and code page 932 bytes, and the save, load and line-splitting methods reuse them.
 * LoadTextFileAllToArray reads raw bytes through the byte overload of LoadTextFileAll and passes
 * them to ToArray. FileCutter dispatches on the FCCUT3 mode values and calls itself with other
 * modes to build some results. No state is shared: every helper is static and works only on its
 * arguments and the file system.
 */
namespace AltaVex
{
    /// <summary>
    /// Stores six licence values behind get/set properties with no checks, so any string (including
    /// null) and any int are accepted and returned unchanged.
    /// </summary>
    public class LicenceClass
    {
        private string m_strLicenceID;
        private int m_nLineupID;
        private string m_strOption;
        private int m_nOptionFlag;
        private int m_nUseCount;
        private int m_nCount;
        public string LicenceID
        {
            get
            {
                return m_strLicenceID;
            }
            set
            {
                m_strLicenceID = value;
            }
        }
        public int LineupID
        {
            get
            {
                return m_nLineupID;
            }
            set
            {
                m_nLineupID = value;
            }
        }
        public string Option
        {
            get
            {
                return m_strOption;
            }
            set
            {
                m_strOption = value;
            }
        }
        public int OptionFlag
        {
            get
            {
                return m_nOptionFlag;
            }
            set
            {
                m_nOptionFlag = value;
            }
        }
        public int UseCount
        {
            get
            {
                return m_nUseCount;
            }
            set
            {
                m_nUseCount = value;
            }
        }
        public int Count
        {
            get
            {
                return m_nCount;
            }
            set
            {
                m_nCount = value;
            }
        }
    }
}

namespace AltaVex
{
    public class csSZlib
    {
        /// <summary>
        /// Mode values for FileCutter. Each branch there compares mode against one of these, so any
        /// int outside 0 to 5 yields an empty string.
        /// </summary>
        public static int FCCUT3_PATHONLY = 0; //!< フォルダ群のみ
        public static int FCCUT3_FILEONLY = 1; //!< ファイルのみ
        public static int FCCUT3_EXTONLY = 2; //!< 拡張のみ
        public static int FCCUT3_FILEEXT = 3; //!< ファイル＋拡張
        public static int FCCUT3_CUTEXT = 4; //!< 拡張抜き出し
        public static int FCCUT3_DRIVEONLY = 5; //!< ドライブ名のみ抽出

//! 抜き出し位置を探しだす
/*!
  \param source	    探される文字列
  \param test		検索対象文字
  \param index	   抜き出したい便宜上の番号
  \return		    探し出した文字列
  \sa FindSearchEXtoEnd()
*/
        public static string FindSearchEX(string source, char test, int index)
        {
            // Walks the fields split by test and returns the one numbered index, counting from 0.
            // For source "a,b,c", test ',' and index 1, the first pass finds ',' at 1 and moves to
            // 2; the second finds ',' at 3 and returns Substring(2, 1) = "b". A missing separator
            // makes the field run to the end, and an index past the last field returns "".
            int srcLength = source.Length;
            int nextSearchPos = 0;
            int fieldIndex = 0;
            // The do/while body runs once even for an empty source, so index 0 of "" yields "".
            do
            {
                int pos = source.IndexOf(test, nextSearchPos);
                if (pos == -1)
                {
                    pos = srcLength;
                }

                if (fieldIndex == index)
                {
                    return source.Substring(nextSearchPos, pos - nextSearchPos);
                }
                fieldIndex++;
                nextSearchPos = pos + 1;

            } while (nextSearchPos < srcLength);

            return "";
        }

//! 抜き出し位置を探しだす
/*!
  \param source	    探される文字列
  \param test	    検索対象文字
  \param index	    抜き出したい便宜上の番号
  \return		    探し出した文字列
  \sa FindSearchEX()
*/
        public static string FindSearchEXtoEnd(string source, char test, int index)
        {
            // Same field walk as FindSearchEX, but the result runs from the start of the chosen
            // field to the end of source, separators included: "a,b,c" with ',' and index 1 gives
            // "b,c".
            int srcLength = source.Length;
            int nextSearchPos = 0;
            int fieldIndex = 0;
            do
            {
                int pos = source.IndexOf(test, nextSearchPos);
                if (pos == -1)
                {
                    pos = srcLength;
                }
                if (fieldIndex == index)
                {
                    return source.Substring(nextSearchPos);
                }
                fieldIndex++;
                nextSearchPos = pos + 1;

            } while (nextSearchPos < srcLength);
            return "";
        }

//! バイトデータをシフトJISの文字列にする
/*!
  \param bbb	   シフトJISのデータ
  \return		  文字列
  \sa UnicodeToShiftJisMemory()
*/
        public static string ShiftJisMemoryToUnicode(byte[] bbb)
        {
            // Code page 932 is Shift_JIS. The char buffer is sized by GetCharCount over the whole
            // array, so GetChars fills it exactly.
            System.Text.Encoding shiftJis = System.Text.Encoding.GetEncoding(932); // Shift_JIS
            char[] outchr_buffer = new char[shiftJis.GetCharCount(bbb, 0, bbb.Length)];
            shiftJis.GetChars(bbb, 0, bbb.Length, outchr_buffer, 0);

            return new string(outchr_buffer);
        }

//! 文字列をシフトJISにする
/*!
  \param targetString	シフトJISにしたい文字列
  \return		        データ
*/
        public static byte[] UnicodeToShiftJisMemory(string targetString)
        {
            System.Text.Encoding shiftJis = System.Text.Encoding.GetEncoding(932); // Shift_JIS
            return shiftJis.GetBytes(targetString);
        }

//! シフトJISの全テキストファイルを書き込む
/*!
  \param outpath	書き込み先
  \param datas		セーブする文字列
  \return		    常にtrue
  \sa SaveTextFileAll()
*/
        public static bool SaveTextFileAll(string outpath, System.Collections.Generic.List<string> datas)
        {
            // FileMode.Create truncates an existing file. Each string is written as raw Shift_JIS
            // bytes with no length prefix and no separator, so callers must include their own line
            // endings. I/O errors propagate, and true is returned whenever the method completes.
            using (System.IO.FileStream fileStream = new System.IO.FileStream(outpath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite))
            {
                System.IO.BinaryWriter writer = new System.IO.BinaryWriter(fileStream);

                for (int i = 0, end = datas.Count; i < end; i++)
                {
                    byte[] data = UnicodeToShiftJisMemory(datas[i]);
                    writer.Write(data);
                }
            }
            return true;
        }

//! シフトJISの全テキストファイルを書き込む
/*!
  \param outpath	書き込み先
  \param datas		セーブする文字列
  \return		    常にtrue
  \sa SaveTextFileAll()
*/
        public static bool SaveTextFileAll(string outpath, string[] datas)
        {
            // Array form of the List overload with identical output: the concatenated Shift_JIS
            // bytes of every element.
            using (System.IO.FileStream fileStream = new System.IO.FileStream(outpath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite))
            {
                System.IO.BinaryWriter writer = new System.IO.BinaryWriter(fileStream);

                for (int i = 0, end = datas.Length; i < end; i++)
                {
                    byte[] data = UnicodeToShiftJisMemory(datas[i]);
                    writer.Write(data);
                }
            }
            return true;
        }

//! シフトJISの全テキストファイルを読み込む
/*!
  \param inpath	読み込み元
  \param modori	読み込んだ文字列
  \return		読み込みの成功
*/
        public static bool LoadTextFileAll(string inpath, ref System.Text.StringBuilder modori)
        {
            // Any exception, such as a missing file, gives false and leaves modori untouched. On
            // success, modori is replaced by a new builder holding the decoded text.
            try
            {
                using (System.IO.FileStream fileStream = new System.IO.FileStream(inpath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {

                    long fileLength = fileStream.Length;
                    byte[] data = new byte[fileLength];
                    fileStream.Read(data, 0, (int)fileLength);

                    string text = ShiftJisMemoryToUnicode(data);

                    modori = new System.Text.StringBuilder(text);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

//! シフトJISの全テキストファイルをバイト配列にして読み込む
/*!
  \param inpath	読み込み元
  \param modori	読み込んだバイト配列
  \return		読み込みの成功
*/
        public static bool LoadTextFileAll(string inpath, ref byte[] modori)
        {
            // Byte form used by LoadTextFileAllToArray: the raw file bytes are returned through
            // modori without decoding. Any exception gives false and leaves modori unchanged.
            try
            {
                using (System.IO.FileStream fileStream = new System.IO.FileStream(inpath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {

                    long fileLength = fileStream.Length;
                    byte[] data = new byte[fileLength];
                    fileStream.Read(data, 0, (int)fileLength);

                    modori = data;
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }

//! バイナリのファイルを書き込む
/*!
  \param b_byte	書き込みたいデータ
  \param path	書き込み先
  \return		成否
  \sa LoadBinaryAll()
*/
        public static bool SaveBinaryAll(byte[] b_byte, string path)
        {
            bool bRet = false;
            System.IO.FileStream fs = null;
            System.IO.BinaryWriter writer = null;
            try
            {
                // Create makes or truncates the file. Only IOException is caught and reported on
                // the console; other exceptions still pass through finally, which closes the
                // writer and with it the stream before they reach the caller.
                fs = new System.IO.FileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.Write);
                writer = new System.IO.BinaryWriter(fs);
                writer.Write(b_byte, 0, b_byte.Length);
                bRet = true;
            }
            catch (System.IO.IOException ex)
            {
                System.Console.WriteLine(ex.ToString());
                bRet = false;
            }
            finally
            {
                if (writer != null)
                {
                    writer.Close();
                }
                if (fs != null)
                {
                    fs.Close();
                }
            }
            return bRet;

        }

//! バイナリのファイルを読み込む
/*!
  \param inpath	読み込み元
  \return		読み込んだデータ
  \sa SaveBinaryAll()
*/
        public static byte[] LoadBinaryAll(string inpath)
        {
            // Returns the whole file as bytes, or null on any exception, so callers test for null
            // instead of catching.
            try
            {
                using (System.IO.FileStream fileStream = new System.IO.FileStream(inpath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    long fileLength = fileStream.Length;
                    byte[] data = new byte[fileLength];
                    fileStream.Read(data, 0, (int)fileLength);
                    return data;
                }
            }
            catch
            {
            }
            return null;
        }

//! テキストを行ごとに区切る関数
/*!
  \param sinniti	区切りたいデータ
  \param startFlag	読みだし開始の合図の文字列
  \return			行ごとに区切った文字列(配列)
  \sa LoadTextFileAllToArray()
  \sa ToArray()
*/
        public static string[] ToArray(byte[] sinniti, string startFlag)
        {
            // CRLF is folded to LF before splitting, so Windows and Unix line endings give the
            // same lines. A final newline leaves an empty last element.
            string scripts = ShiftJisMemoryToUnicode(sinniti).Replace("\r\n", "\n");

            string[] lines = scripts.Split('\n');

            System.Collections.Generic.List<string> linesAfterStart = new System.Collections.Generic.List<string>();

            int lineIndex, lineCount = lines.Length;
            bool started = false;

            //startFlagがnullのときは、すぐに
            if( startFlag==null )
            {
                started = true;
            }

            for (lineIndex = 0; lineIndex < lineCount; lineIndex++)
            {
                if (started == false)
                {
                    // The marker line itself is never returned; collection starts with the next
                    // line. For example, lines "x", "#s", "a", "b" with startFlag "#s" give "a",
                    // "b". If no line matches, the result is empty. CompareTo is
                    // culture-sensitive, so a match follows current-culture rules rather than
                    // ordinal ones.
                    if (lines[lineIndex].CompareTo(startFlag) == 0)
                    {
                        started = true;
                    }
                }
                else
                {
                    linesAfterStart.Add(lines[lineIndex]);
                }

            }
            return linesAfterStart.ToArray();
        }

//! テキストファイルを読み込み、行ごとに区切る関数
/*!
  \param inpath	読み込み元
  \param startFlag	読みだし開始の合図の文字列
  \return			行ごとに区切った文字列(配列)
  \sa ToArray()
*/
        public static string[] LoadTextFileAllToArray(string inpath, string startFlag)
        {
            byte[] bytes = null;
            // null signals a read failure. This differs from an empty array, which means no lines
            // followed the marker.
            if (LoadTextFileAll(inpath, ref bytes) == false)
                return null;

            return ToArray(bytes, startFlag);
        }

//! バイナリのファイルを読み込む
/*!
  \param inpath	 読み込み元
  \param ByteData  読み込んだデータ
  \return		読み込みの成功
*/
    
        public static bool RequestReceiveFile(string inpath, ref byte[] ByteData)
        {
            try
            {
                using (System.IO.FileStream fileStream = new System.IO.FileStream(inpath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    // Read may return fewer bytes than asked. The loop therefore advances readPos
                    // until Read returns 0, which happens once readPos reaches fileLength and the
                    // requested count is 0.
                    long readPos = 0;
                    long fileLength = fileStream.Length;
                    byte[] data = new byte[fileLength];
                    while (true)
                    {
                        int readCount = fileStream.Read(data, (int)readPos, (int)(fileLength - readPos));
                        if (readCount == 0)
                        {
                            break;
                        }
                        readPos += readCount;
                    }
                    // ByteData is set only after the full read. On any exception, a message goes
                    // to the console, false is returned, and ByteData keeps its old value.
                    ByteData = data;
                }
            }
            catch (System.Exception e)
            {
                System.Console.Write("The following error occurred: " + e.Message);
                return false;
            }
            return true;

        }

//! クライアント側のファイルを保存する
/*!
  \param outpath	保存先
  \param ByteData	クライアント側から送られてくるデータ
  \return			保存の成功
*/
        public static bool SendFile(string outpath, byte [] ByteData)
        {
            try
            {

                // Create truncates any existing file, so a null ByteData leaves an empty file and
                // still returns true. Errors are written to the console and give false.
                using (System.IO.FileStream file = new System.IO.FileStream(outpath, System.IO.FileMode.Create, System.IO.FileAccess.Write))
                {
                    if (ByteData != null)
                    {
                        file.Write(ByteData, 0, ByteData.Length);
                    }
                }

            }
            catch (System.Exception e)
            {
                System.Console.Write("The following error occurred: " + e.Message);
                return false;
            }
            return true;
        }

//! ディープコピーメソッド
/*!
  \param source	コピー対象
  \return		対象をディープコピーしたものを返す
*/
        public static object DeepClone(object source)
        {
            // Copies the object graph in three steps: it serializes source into a memory buffer,
            // rewinds to position 0 because Serialize leaves the position at the end, and
            // deserializes a new graph. Source and every object it references must be serializable
            // by BinaryFormatter.
            object clone = null;
            using (System.IO.MemoryStream bufferStream = new System.IO.MemoryStream())
            {
                System.Runtime.Serialization.Formatters.Binary.BinaryFormatter formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(); //シリアライズ用のクラスのインスタンスを作る.

                try
                {
                    formatter.Serialize(bufferStream, source); // バイナリ形式で書き込む
                }
                catch (System.Exception e)
                {
                    System.Console.Write("The following error occurred: " + e.Message);
                }

                //オブジェクトの参照をファイルの先頭に移動する.
                bufferStream.Position = 0;

                //コピーを作る.
                clone = formatter.Deserialize(bufferStream);
            }

            return clone;
        }



//! クラスをバイトエレメントに変更して返す
/*!
  \param source	クラスエレメント（それが含む要素も含めてクラス）
  \return		バイトエレメント
  \sa ByteCloneToClass()
*/
        public static byte[] ClassCloneToByte(object source)
        {
            // Pairs with ByteCloneToClass. The returned array holds the BinaryFormatter image of
            // source, or null when serialization failed and the error was printed.
            using (var bufferStream = new System.IO.MemoryStream())
            {
                var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(); //シリアライズ用のクラスのインスタンスを作る.
                try
                {
                    formatter.Serialize(bufferStream, source); // バイナリ形式で書き込む
                }
                catch (System.Exception e)
                {
                    System.Console.Write("The following error occurred: " + e.Message);
                    return null;
                }

                return bufferStream.ToArray();
            }
        }


//! バイトエレメントをクラスに変更して返す
/*!
  \param source	バイトエレメント配列
  \return		クラスに変換して返す
  \sa ClassCloneToByte()
*/
        public static object ByteCloneToClass(byte[] source)
        {
            // Rebuilds an object from bytes made by ClassCloneToByte. A deserialization failure is
            // printed and yields null, so callers should check for null before casting.
            object clone = null;

            using (var bufferStream = new System.IO.MemoryStream(source))
            {

                System.Runtime.Serialization.Formatters.Binary.BinaryFormatter formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(); //シリアライズ用のクラスのインスタンスを作る.

                try
                {
                    clone = formatter.Deserialize(bufferStream);
                }
                catch (System.Exception e)
                {
                    System.Console.Write("The following error occurred: " + e.Message);
                }
            }
           
            return clone;
        }

//! 文字列を簡易的に切断
/*!
  \param str	切断する文字列
  \param mode	どの時点で切断するか
  \return		切断した結果の文字列
  \par           modeが指す切断文字列の意味と例
  FCCUT3_PATHONLY=0          FilePathNameExtが"c:\pleiades\data.txt"とすると"c:\pleiades\"  \n
  mode=FCCUT3_FILEONLY       FilePathNameExtから抽出して"data"を返す　(=1)                \n
  mode=FCCUT3_EXTONLY        FilePathNameExtから抽出して".txt"を返す  (=2)                \n
  mode=FCCUT3_FILEEXT        FilePathNameExtから抽出して"data.txt"を返す  (=3)            \n
  mode=FCCUT3_CUTEXT         拡張子を抜いて"c:\pleiades\data"を返す  (=4)                 \n
  mode=FCCUT3_DRIVEONLY      "c"に変換して返す  (=5)                                      \n
*/
        public static string FileCutter(string str, int mode)
        {
            string ret = "";
            if (mode == csSZlib.FCCUT3_PATHONLY)
            {
                // GetDirectoryName drops the file name, and the result is made to end in a
                // backslash unless it already ends in '\' or ':'. For example,
                // "c:\pleiades\data.txt" gives "c:\pleiades" and then "c:\pleiades\". A bare name
                // such as "data.txt" has an empty directory and returns "".
                ret = System.IO.Path.GetDirectoryName(str);
                if (string.IsNullOrEmpty(ret))
                {
                    return "";
                }
                if (ret.Substring(ret.Length - 1, 1).CompareTo(":") == 0)
                {
                    return ret;
                }
                else
                {
                    if (ret.Substring(ret.Length - 1, 1).CompareTo("\\") == 0)
                    {
                        return ret;
                    }
                    else
                    {
                        ret = ret + "\\";
                        return ret;
                    }
                }
            }
            if (mode == csSZlib.FCCUT3_FILEONLY)
            {
                // The name without its extension is found by trimming the extension's length from
                // the file name: "data.txt" minus ".txt" (4 chars) gives "data". With no
                // extension, nothing is trimmed.
                string fileNameWithExt = FileCutter(str, csSZlib.FCCUT3_FILEEXT);
                string exts = FileCutter(str, csSZlib.FCCUT3_EXTONLY);
                ret = fileNameWithExt.Substring(0, fileNameWithExt.Length - exts.Length);
                return ret;
            }
            if (mode == csSZlib.FCCUT3_EXTONLY)
            {
                // GetExtension keeps the leading dot, e.g. ".txt", and returns "" when there is
                // none. The FILEONLY and CUTEXT branches rely on this length.
                ret = System.IO.Path.GetExtension(str);
                return ret;
            }
            if (mode == csSZlib.FCCUT3_FILEEXT)
            {
                ret = System.IO.Path.GetFileName(str);
                return ret;
            }
            if (mode == csSZlib.FCCUT3_CUTEXT)
            {
                // Removes only the last extension: "c:\pleiades\data.tar.gz" becomes
                // "c:\pleiades\data.tar".
                string exts = FileCutter(str, csSZlib.FCCUT3_EXTONLY);
                ret = str.Substring(0, str.Length - exts.Length);
                return ret;
            }
            if (mode == csSZlib.FCCUT3_DRIVEONLY)
            {
                try
                {
                    // Takes the first two characters of the root when it contains ':', so
                    // "c:\pleiades\data.txt" yields "c:" with the colon. A root without ':', such
                    // as a UNC share or a relative path, leaves "". Any exception from GetPathRoot
                    // also gives "".
                    string pathRoot = System.IO.Path.GetPathRoot(str);
                    if (pathRoot.Length >= 2 && pathRoot.IndexOf(":") != -1)
                    {
                        ret = pathRoot.Substring(0, 2);
                    }
                }
                catch (System.Exception)
                {
                    ret = "";
                }
                return ret;
            }
            return "";
        }

//! フォルダ名とファイル名を分離する
        private static void SplitPath(string path, out string dir, out string name)
        {
            // 末尾から"\"、"/"、":"を探してフォルダ名とファイル名を分離する。
            int i = path.Length;
            // Scans backwards for the last '\', '/' or ':' and splits just after it, keeping the
            // separator in dir. For example, "c:\dir\file.txt" gives "c:\dir\" and "file.txt",
            // while a path with no separator gives "" and the whole path.
            for (; i > 0; i--)
            {
                char c = path[i - 1];
                if (c == '\\' || c == '/' || c == ':')
                {
                    break;
                }
            }
            dir = path.Substring(0, i);
            name = path.Substring(i);
        }


    }

}

/*
 * Adds pictures and simple shapes to a drawing stream held in this list's block, and writes the
 * matching records into a sheet's record list. ImageLoad joins a workbook's drawing-group record
 * and its CONTINUE records into the block; AppendImage and AppendShape extend it, using
 * ImageCreate when it is still empty, ImageAppend to store a new picture, and CreateChartData for
 * the sheet's shape, OBJ and text records. ImageSave and ImageEditedSave write the block back as
 * records of at most 8224 bytes. The fields image and imageDataFileSize carry a loaded picture
 * into ImageAppend, so loading comes first.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;
using JalvoRia.Compression.Libs.zlib;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 画像を扱うリストクラス（拡張用）
    /// </summary>
    internal class XlsListImageEx : XlsListImage
    {
        /// <summary>
        /// ブリップデータ
        /// </summary>
        internal bool isBlipData = false;

        /// <summary>
        /// 画像データ
        /// </summary>
        private IMAGE image;

        /// <summary>
        /// 取り込む画像データのバイトサイズ
        /// </summary>
        private int imageDataFileSize = 0;

        /// <summary>
        /// Static, so all instances in the process draw from one sequence; ImageAppend puts each
        /// value into a blip's unique ID, so two pictures added in the same tick still get
        /// different IDs.
        /// </summary>
        private static int counter = 0;

        /// <summary>
        /// 画像を扱うリストクラス（拡張用）
        /// </summary>
        public XlsListImageEx()
        {
        }

        /// <summary>
        /// 画像の追加
        /// </summary>
        /// <param name="listEB">シートオブジェクト用全リスト</param>
        /// <param name="listEC">シート毎オブジェクト用リスト</param>
        /// <param name="drawImageNo">抽象図形番号</param>
        /// <param name="prop">画像属性情報</param>
        /// <param name="fileName">ファイル名</param>
        /// <param name="bytes">バイト配列</param>
        /// <returns></returns>
        internal bool AppendImage(XlsList listEB, XlsList listEC, int drawImageNo, IMAGEPROPERTIES prop, string fileName, byte[] bytes)
        {
            /* 画像の読み込み */
            if (bytes != null)
            {
                // The caller's array is copied, so later changes to it do not reach the stored
                // picture; when bytes are given the file name is not read at all.
                imageDataFileSize = bytes.Length;
                image = new IMAGE();
                image.img = new byte[bytes.Length];
                Array.Copy(bytes, image.img, bytes.Length);
            }
            else
            {
                // Without bytes, a file is read only for a new picture (drawImageNo 0); a positive
                // or negative number reuses a stored blip and needs no picture data.
                if (drawImageNo == 0)
                {
                    if (String.IsNullOrEmpty(fileName))
                    {
                        return false;
                    }
                    if (!LoadImageDataFile(fileName, prop))
                    {
                        return false;
                    }
                }
            }

            /* データ新規作成時の処理 */
            bool isBlockEmpty = (blockSize == 0);
            // A fresh block gets the drawing-group skeleton from ImageCreate, whose saved shape
            // counters already start at 3; Incrementcsp below is skipped in that case so those
            // starting values stay.
            if (isBlockEmpty)
            {
                ImageCreate();
            }

            /* 画像の埋め込み */
            int nBlip = blip.Count;
            // drawImageNo picks the blip by 1-based position: 0 appends a new one and uses it as
            // the last, a positive value names one directly, and a negative value counts back from
            // the end.
            if (drawImageNo == 0) /* 新規の場合 */
            {
                ImageAppend(prop);
                nBlip++;
            }

            if (drawImageNo > 0)
            {
                if (drawImageNo > nBlip)
                {
                    return false;
                }
                nBlip = drawImageNo;
            }
            if (drawImageNo < 0)
            {
                // Example with 3 blips: -1 gives 3 - 1 + 1 = 3, the last one; -3 gives 1, the
                // first; -4 gives 0 and the call fails.
                nBlip += drawImageNo;
                nBlip++;
                if (nBlip <= 0)
                {
                    return false;
                }
            }

            /* 書き込んだ場合のみ、数量を増加させる */
            if (!isBlockEmpty)
            {
                Incrementcsp();
            }

            /* セルの計算用情報 */
            MSOFBH blipMSOFBH = new MSOFBH(blip[nBlip - 1]);
            // Reads the chosen blip's BSE from offset 8, past its record header, and raises its
            // reference count by one for the new shape that will point at it; Update stores the
            // raised count.
            IMAGE blipImage = new IMAGE(blip[nBlip - 1], 8);
            blipImage.fbse.cRef++;
            blipImage.Update();

            /* 表示用データの作成 */
            CreateChartData(true, nBlip, listEC, prop);

            return true;
        }

        /// <summary>
        /// 基本図形の追加
        /// </summary>
        /// <param name="listEB">シートオブジェクト用全リスト</param>
        /// <param name="listEC">シート毎オブジェクト用リスト</param>
        /// <param name="shapeType">図形の形状</param>
        /// <param name="prop">画像属性情報</param>
        /// <returns></returns>
        internal bool AppendShape(XlsList listEB, XlsList listEC, int shapeType, IMAGEPROPERTIES prop)
        {
            /* データ新規作成時の処理 */
            if (blockSize == 0)
            {
                // Unlike AppendImage, no picture is stored here; shapeType goes to CreateChartData
                // in the place of a blip number.
                ImageCreate();
            }
            else    // saved info update
            {
                Incrementcsp();
            }
            /* 表示用データの作成 */
            CreateChartData(false, shapeType, listEC, prop);

            return true;
        }

        /// <summary>
        /// シートで使用されている図形の量が変更された場合の情報を格納する
        /// </summary>
        internal void Incrementcsp()
        {
            byte[] b = null;
            short t = -1;
            short r = -1;
            DGR dgr = new DGR();

            // Walks from the first record until GetFDGG returns a non-negative offset, meaning b
            // holds the drawing-group atom at that offset; only that first match is changed.
            Top();
            while (Read(ref t, ref r, ref b) == 0)
            {
                int dgget = XlsBookData.GetFDGG(b, r);
                if (dgget >= 0)
                {
                    dgr.SetBytes(b, dgget);
                    // If either counter is already at UInt32.MaxValue the walk ends with nothing
                    // changed; otherwise both rise by one and the re-serialized DGR is copied over
                    // b at the offset it was read from.
                    if (dgr.fdgg.cspSaved == UInt32.MaxValue || dgr.fidcl.cspidCur == UInt32.MaxValue)
                    {
                        break;
                    }
                    dgr.fdgg.cspSaved++;
                    dgr.fidcl.cspidCur++;
                    Array.Copy(dgr.GetBytes(), 0, b, dgget, dgr.GetBytes().Length);
                    
                    break;
                }
            }
        }

        /// <summary>
        /// 該当するインデックスのブリップデータを返却する
        /// </summary>
        /// <param name="index">インデックス</param>
        /// <returns>ブリップデータ</returns>
        internal byte[] GetBlipData(int index)
        {
            // The index here is 0-based, unlike drawImageNo in AppendImage; an index out of range
            // gives null.
            if (index < 0 || index >= blip.Count)
            {
                return null;
            }

            return blip[index];
        }

        /// <summary>インポート用　ブリップデータの個数を返却する</summary>
        /// <returns>ブリップデータの個数</returns>
        internal int GetBlipCount()
        {
            return blip.Count;
        }

        /// <summary>
        /// 画像リストのバイトデータ取りだし
        /// </summary>
        /// <param name="list">コピー元となるリスト</param>
        internal void ImageLoad(XlsList list)
        {
            // Clears this list first, so any earlier block is dropped even when the source list
            // yields nothing.
            Clear();
            bool isImg = false;

            // Subtracts 4 bytes per record from the list's dataSize to size a buffer for the
            // record bodies alone; the loop below refuses any record that would run past it.
            uint AllBytes = (uint)(list.dataSize - list.dataCount * 4);
            if (AllBytes <= 0)
            {
                return;
            }
            byte[] buffer = new byte[AllBytes];
            int AllByteCount = 0;

            short t = -1;
            short r = -1;
            byte[] b = null;

            list.Top();
            while (list.Read(ref t, ref r, ref b) == 0)
            {
                // Only the leading run of drawing-group and CONTINUE records is joined; the first
                // record of any other type ends the copy.
                if (t != XlsRecordId.RECORD_MSODRAWINGGROUP && t != XlsRecordId.RECORD_CONTINUE)
                {
                    break;
                }
                if (r < 0 || (uint)r > AllBytes - (uint)AllByteCount)
                {
                    break;
                }
                Array.Copy(b, 0, buffer, AllByteCount, r);
                AllByteCount += r;
            }
            MSOFBH msofbh = new MSOFBH(buffer);
            // The walk runs only when the first header's length plus its own 8 bytes covers the
            // whole buffer, so the data must be one top-level container; otherwise nothing is
            // written into this list.
            if (AllBytes != msofbh.cbLength + 8)
            {
                isImg = true;
            }
            // Steps header by header: a container (version 0xF) is entered by moving just past its
            // 8-byte header, an atom is skipped by adding its length. Example: a container at 0
            // moves to 8; a 24-byte atom at 8 moves to 8 + 24 + 8 = 40.
            for (AllByteCount = 0; !isImg && AllByteCount < AllBytes; AllByteCount += 8)
            {
                if (AllBytes - (uint)AllByteCount < 8)
                {
                    break;
                }
                msofbh.SetBytes(buffer, AllByteCount);
                // An atom whose length runs past the end of the buffer ends the walk before it is
                // written.
                if (msofbh.ver != 0x000fU && msofbh.cbLength > AllBytes - (uint)AllByteCount - 8)
                {
                    break;
                }
                if (msofbh.fbt == 0xf001U)
                {
                    // Records that the data already holds a blip store, so ImageAppend will not
                    // insert another one.
                    isBlipData = true;
                }
                // Each header and the offset of its body go to DrawFmtWrite, rebuilding the record
                // structure in this list.
                DrawFmtWrite(msofbh, buffer, (AllByteCount + 8), false); /* 図形フォーマットレコードの書き込み */
                if (msofbh.ver != 0x000fU)
                {
                    AllByteCount += (int)msofbh.cbLength;
                }
            }
            buffer = null;
        }

        /// <summary>
        /// 画像リストのバイトデータ設定（コピー元は未編集）
        /// </summary>
        /// <param name="list">画像取り出し先になるリスト</param>
        internal void ImageSave(XlsList list)
        {
            list.Clear();

            // Cuts the block into records of at most 8224 bytes: the first is a drawing-group
            // record, the rest are CONTINUE. Example: 20000 bytes become 8224, 8224 and 3552.
            byte[] buffer = GetBlockData();
            uint readbytes = 0;
            uint recbytes = 0;
            while (recbytes < blockSize)
            {
                readbytes = Math.Min((uint)(blockSize - recbytes), 8224u);
                list.Append(recbytes == 0 ? XlsRecordId.RECORD_MSODRAWINGGROUP : XlsRecordId.RECORD_CONTINUE, (Int16)(readbytes), buffer, (int)recbytes);
                recbytes += readbytes;
            }
        }

        /// <summary>
        /// 画像リストのバイトデータ設定（コピー元は編集済）
        /// </summary>
        /// <param name="list">画像取り出し先になるリスト</param>
        internal void ImageEditedSave(XlsList list)
        {
            list.Clear();

            // Same split as ImageSave, but reads blockBuffer directly instead of going through
            // GetBlockData.
            byte[] buffer = blockBuffer;
            uint readbytes = 0;
            uint recbytes = 0;
            while (recbytes < blockSize)
            {
                readbytes = Math.Min((uint)(blockSize - recbytes), 8224u);
                list.Append(recbytes == 0 ? XlsRecordId.RECORD_MSODRAWINGGROUP : XlsRecordId.RECORD_CONTINUE, (Int16)(readbytes), buffer, (int)recbytes);
                recbytes += readbytes;
            }
        }

        /// <summary>
        /// 外部ファイルから画像を取り出し
        /// </summary>
        /// <param name="fileName">取り出すファイル名</param>
        /// <param name="prop">画像の属性情報</param>
        /// <returns>処理結果</returns>
        private bool LoadImageDataFile(String fileName, IMAGEPROPERTIES prop)
        {
            if (String.IsNullOrEmpty(fileName) || prop == null)
            {
                return false;
            }

            // Clears any earlier picture first, so a failed load leaves image null and the size 0.
            image = null;
            imageDataFileSize = 0;
            // In mode 1 the file is zlib-compressed at level -1, zlib's default, into memory and
            // kept inside an EMF header, with cb the original file length and cbSave the
            // compressed length; other modes keep the raw bytes in image.img.
            if (prop.wmfMode == 1)
            {
                MemoryStream m_stream = new MemoryStream();
                ZOutputStream outStream = new ZOutputStream(m_stream, -1);

                FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                int filelen = (int)fs.Length;
                try
                {
                    byte[] buf = new byte[2000];
                    int len;
                    while ((len = fs.Read(buf, 0, 2000)) > 0)
                    {
                        outStream.Write(buf, 0, len);
                    }
                    outStream.Flush();
                }
                catch
                { }
                outStream.Close();
                byte[] bytesList = m_stream.ToArray();
                fs.Close();
                m_stream.Close();

                imageDataFileSize = bytesList.Length;
                image = new IMAGE();
                image.emfHeader = new EMF_HEADER();
                image.emfHeader.cb = filelen;
                image.emfHeader.cbSave = imageDataFileSize;
                image.emfHeader.fCompression = 0;
                image.emfHeader.fFilter = 0xFE;
                image.emfHeader.pvBits = new byte[image.emfHeader.cbSave];
                image.emfHeader.ptSize = prop.wmfSize;
                image.emfHeader.rcBounds = prop.wmfBounds;
                Array.Copy(bytesList, 0, image.emfHeader.pvBits, 0, bytesList.Length);
                // Adds 34 bytes on top of the compressed length; ImageAppend builds every record
                // length for this picture from that total.
                imageDataFileSize += (6 + 24 + 4);
                return true;
            }
            try
            {
                using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    imageDataFileSize = (int)fs.Length;
                    image = new IMAGE();
                    image.img = new byte[imageDataFileSize];
                    // A short read counts as failure by zeroing the size, and an empty file also
                    // ends with a size of 0 and a false result.
                    if (fs.Read(image.img, 0, imageDataFileSize) != imageDataFileSize)
                    {
                        imageDataFileSize = 0;
                    }
                }
            }
            catch
            {
                imageDataFileSize = 0;
                return false;
            }
            if (imageDataFileSize == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 画像書き込み用データの作成
        /// </summary>
        private void ImageCreate()
        {
            // Starting values for the drawing-group atom: the shape-ID maximum 1025 is the same
            // first ID CreateChartData uses, and the saved-shape counters start at 3, which
            // Incrementcsp raises when later shapes are added.
            DGR dgg = new DGR();
            dgg.fdgg.spidMax = 1025;
            dgg.fdgg.cidcl = 2;
            dgg.fdgg.cspSaved = 3;
            dgg.fdgg.cdgSaved = 1;
            dgg.fidcl.dgid = 1;
            dgg.fidcl.cspidCur = 3;
            // 82 is the sum of the children written below: 8 + 24 for the Dgg atom, 8 + 18 for the
            // OPT with three 6-byte properties and 8 + 16 for the last atom; changing any of them
            // means changing 82.
            DrawFmtWrite((UInt16)0xF000, (UInt16)0x000F, 82, null, false); /* DGGCONTAINER */
                DrawFmtWrite((UInt16)0xF006, (UInt16)0x0000, 24, dgg.GetBytes(), false); /* Dgg */

            XlsListImage optProps = new XlsListImage();
            optProps.DrawShapeFmtWrite(0x00BF, false, false, (0x0008 << 16) | 0x0008); /* FOPT */
            optProps.DrawShapeFmtWrite(SHAPE_PID_fillColor, false, false, 0x08000041);
            optProps.DrawShapeFmtWrite(SHAPE_PID_lineColor, false, false, 0x08000040);
            byte[] buff = optProps.GetBlockData();
            UInt32 size = (UInt32)optProps.GetDataLength();
            UInt32 count = (UInt32)optProps.dataCount;
            // An OPT header has version 3 with the property count in its instance bits; for three
            // properties the first word is 3 << 4 | 3 = 0x33.
            DrawFmtWrite((UInt16)0xF00B, (UInt16)((Int16)count << 4 | (Int16)0x03), size, buff, false); /* OPT */

            UInt32[] at = new UInt32[] { 
                0x0800000D,
                0x0800000C,
                0x08000017,
                0x100000F7,
            };
            // Packs the four values with BitConverter, 4 bytes each, into the 16-byte body of the
            // final atom.
            buff = new byte[at.Length * 4];
            int buffcount = 0;
            foreach (UInt32 i in at)
            {
                Array.Copy(BitConverter.GetBytes(i), 0, buff, buffcount, 4);
                buffcount += 4;
            }
            DrawFmtWrite((UInt16)0xF11E, (UInt16)0x40, (UInt32)at.Length * 4, buff, false);
        }

        /// <summary>
        /// 画像追加の際に呼び出され、MSOFBHなどを変更する。
        /// </summary>
        private void ImageAppend(IMAGEPROPERTIES prop)
        {
            // Expects image to be set by AppendImage or LoadImageDataFile; a null prop leaves the
            // block unchanged.
            if (prop == null)
            {
                return;
            }

            // A BMP file is stored as a DIB blip, whose data leaves out the 14-byte file header.
            bool isDib = prop.wmfMode != 1 && image.img.Length > 14 && image.img[0] == 0x42 && image.img[1] == 0x4D;
            if (isDib)
            {
                byte[] dib = new byte[image.img.Length - 14];
                Array.Copy(image.img, 14, dib, 0, dib.Length);
                image.img = dib;
                imageDataFileSize = dib.Length;
            }

            //WMFの場合はmetを付加しているので、その分長さを削る
            //これをやっておかないと、zlibが使われているとデータが欠損する
            int imgLength = imageDataFileSize + 36 + 17 + 8;
            if (prop.wmfMode == 1 && imgLength > 0)
            {
                imgLength--;
            }

            short t = -1;
            short r = -1;
            byte[] b = null;
            MSOFBH msofbh = new MSOFBH();

            // 画像属性が設定されていない場合のみ、以下の属性を設定する。
            if (!isBlipData)
            {
                // Only the first picture needs a blip store: the DGG container grows by 8 for the
                // store's own header, and an empty store header is placed in front of the OPT
                // record.
                Top();
                while (Read(ref t, ref r, ref b) == 0)
                {
                    msofbh.SetBytes(b);

                    if (msofbh.fbt == 0xf000U)
                    {
                        msofbh.cbLength += 8; /* 長さを再設定する */
                        msofbh.Update(); /* 値を格納する */
                    }

                    if (msofbh.fbt == 0xf00bU) /* OPTの直前 */
                    {
                        DrawFmtWrite((UInt16)0xF001, (UInt16)((Int16)0 << 4 | (Int16)0x0f), 0, null, true); /* BSTORECONTAINER */
                        break;
                    }
                }
            }

            // This pass grows the DGG container and the store by the new BSE record, imgLength
            // plus its 8-byte header, and raises the store's instance count. Example: imgLength
            // 1061 adds 1069 to each.
            Top();
            while (Read(ref t, ref r, ref b) == 0)
            {
                msofbh.SetBytes(b);
                switch (msofbh.fbt)
                {
                    case 0xf000: /* DGGCONTAINER */
                        {
                            msofbh.cbLength += (UInt32)(imgLength + 8); /* 画像サイズ分+8（fbtとcbLength相当分）を付け加える */
                            msofbh.Update(); /* 値を格納する */
                        }
                        break;
                    case 0xf001: /* BSTORECONTAINER */
                        {
                            // The instance counts the BSE records in the store.
                            msofbh.inst++;
                            msofbh.cbLength += (UInt32)(imgLength + 8); /* 画像サイズ分+8（fbtとcbLength相当分）を付け加える */
                            msofbh.Update(); /* 値を格納する */
                        }
                        break;
                    default: /* なにもしない */
                        break;
                }
            }

            // Unique ID for the blip
            Byte[] id = new byte[] { 0xA3, 0xC0, 0xBA, 0x53, 0x80, 0x39, 0x80, 0x5F, 0x3D, 0xF8, 0x0A, 0xF3, 0x02, 0x70, 0x20, 0x3E };
            // The four 4-byte values written below land at offsets 0, 4, 8 and 12, covering all 16
            // bytes of id, so none of its initial bytes survive.
            Int32 timestamp = (int)DateTime.Now.ToOADate();
            Int32 timetick = (int)DateTime.Now.Ticks;
            int index = 0;
            Array.Copy(BitConverter.GetBytes(timestamp), 0, id, index, 4);
            index += 4;
            Array.Copy(BitConverter.GetBytes(timetick), 0, id, index, 4);
            index += 4;
            Array.Copy(BitConverter.GetBytes(counter++), 0, id, index, 4);
            index += 4;
            Array.Copy(BitConverter.GetBytes(timestamp * timetick), 0, id, index, 4);

            /* 画像情報の書き込み */
            MSOBLIPTYPE msoblip = MSOBLIPTYPE.msoblipJPEG;
            // JPEG is the default type; mode 1 switches to EMF, and the other branch may switch to
            // PNG or DIB.
            MSOBI msobi = MSOBI.msobiJPEG;
            int fbt = 0xF01D;
            if (prop.wmfMode == 1)
            {
                msoblip = MSOBLIPTYPE.msoblipEMF;
                msobi = MSOBI.msobiEMF;
                fbt = 0xF01A;

                /* BSEの処理 */
                image.fbse = new FBSE();
                image.fbse.btWin32 = (byte)msoblip;
                image.fbse.btMacOS = 4;
                Array.Copy(id, image.fbse.rgbUid, id.Length);
                image.fbse.tag = 0xFF;
                // Sizes follow the same sum as imgLength: for 1000 bytes of data the BSE size is
                // 1025 (data + 17 + 8) and the blip header length 1017 (data + 17); in this mode
                // both drop by one below, as imgLength did.
                image.fbse.size = (UInt32)(imageDataFileSize + 17 + 8);
                image.fbse.cRef = 0;

                /* MSOFBHの処理 */
                image.blipHdr.fbt = (UInt32)fbt;
                image.blipHdr.inst = (UInt32)msobi;
                image.blipHdr.ver = 0;
                image.blipHdr.cbLength = (UInt32)(imageDataFileSize + 17);

                Array.Copy(id, image.blipID.rgbUid, id.Length);
                image.fbse.size--;
                image.blipHdr.cbLength--;
                image.blipID.xtag = 0xFF;

                // The BSE header carries version 2 with the blip type in its instance; its body,
                // image.GetBytes(), is imgLength bytes long.
                DrawFmtWrite((UInt16)0xF007, (UInt16)((Int16)msoblip << 4 | (Int16)0x02), (UInt32)imgLength, image.GetBytes(), false); /* BSE */
            }
            else
            {
                // PNG is recognised by its signature bytes and a BMP file became a DIB above;
                // other content is labelled JPEG.
                if (image.img[0] == 0x89 &&
                    image.img[1] == 0x50 &&
                    image.img[2] == 0x4E &&
                    image.img[3] == 0x47)
                {
                    msoblip = MSOBLIPTYPE.msoblipPNG;
                    msobi = MSOBI.msobiPNG;
                    fbt = 0xF01E;
                }
                else if (isDib)
                {
                    msoblip = MSOBLIPTYPE.msoblipDIB;
                    msobi = MSOBI.msobiDIB;
                    fbt = 0xF01F;
                }

                /* BSEの処理 */
                image.fbse = new FBSE();
                // Here the Windows and Mac type bytes are the same; in the EMF branch the Mac byte
                // is set on its own.
                image.fbse.btWin32 = image.fbse.btMacOS = (byte)msoblip;
                Array.Copy(id, image.fbse.rgbUid, id.Length);
                image.fbse.tag = 0xFF;
                image.fbse.size = (UInt32)(imageDataFileSize + 17 + 8);
                image.fbse.cRef = 0;

                /* MSOFBHの処理 */
                image.blipHdr.fbt = (UInt32)fbt;
                image.blipHdr.inst = (UInt32)msobi;
                image.blipHdr.ver = 0;
                image.blipHdr.cbLength = (UInt32)(imageDataFileSize + 17);

                Array.Copy(id, image.blipID.rgbUid, id.Length);
                image.blipID.xtag = 0xFF;

                DrawFmtWrite((UInt16)0xF007, (UInt16)((Int16)msoblip << 4 | (Int16)0x02), (UInt32)imgLength, image.GetBytes(), false); /* BSE */
            }
        }

        /// <summary>
        /// 表示用のレコードデータ作成と挿入
        /// </summary>
        /// <param name="isFileMode">ファイル表示</param>
        /// <param name="blipNo">抽象図形番号</param>
        /// <param name="list">シート毎のオブジェクト用保持リスト</param>
        /// <param name="prop">画像属性格納領域へのポインタ</param>
        private void CreateChartData(bool isFileMode, int blipNo, XlsList list, IMAGEPROPERTIES prop)
        {
            // Builds the new shape container in spRecords, scans the sheet list to grow its
            // drawing containers and take new IDs, then appends the drawing, OBJ and optional text
            // records to list; a null prop adds nothing.
            if (prop == null)
            {
                return;
            }

            /* 各部情報 */
            XlsListImage listEC = new XlsListImage();       /* 共通記録情報 */
            int TextLen = !String.IsNullOrEmpty(prop.textBoxStr) ? prop.textBoxStr.Length : 0;
            // Defaults for a sheet without an FDG yet: the first shape ID 1025, as in ImageCreate,
            // and one shape; the scan below replaces both from an existing FDG.
            int id = 1025;                                  /* ID名 */
            int nSP = 1;                                    /* 図形の数量 */
            UInt16 maxsh = 0;                               /* 同シート内のDRAWINGルールの最大値 */
            MSOFBH MSOsp3 = null;                           /* 基本図形の共通記録情報 */
            MSOFBH MSOsp2 = null;                           /* DGから始まる開始の情報 */
            MSOFBH MSOsp = null;                            /* 画像描画情報 */
            MSOFBH MSOspgr2 = null;
            MSOFBH MSOspgr = null;
            MSOFBH MSOsp3gr = null;                         /* 表のワークシートにある図形などに付く情報 */
            XlsListImage spRecords = new XlsListImage();    /* SP追加の際に付加される情報一つめ */
            XlsListImage groupRecords = new XlsListImage(); /* SPGR追加の際に付加される情報 */
            XlsListImage dgRecords = new XlsListImage();    /* DG追加の際に付加される情報 */
            XlsListImage optProps = new XlsListImage();     /* 共通記録情報生成用 */
            FSP fsp = new FSP();
            {
                fsp.spid = (UInt32)id; /* ID名 */
                fsp.grfPersistent = 0x0A00; /* fHaveAnchor | fHaveSpt */
                fsp.grfPersistent |= prop.grfPersistent; /* Chart.setDrawingImageAlignで変更された情報 */
            }
            // The container header is written with length 0 and gets its real length later through
            // MSOsp.
            spRecords.DrawFmtWrite((UInt16)0xF004, (UInt16)0x000F, 0, null, false); /* SPCONTAINER */

            if (isFileMode)
            {
                // The angle goes in the high 16 bits: 90 becomes 0x005A0000; values outside 1 to
                // 359 are left out.
                if (prop.angle > 0 && prop.angle < 360)
                {
                    optProps.DrawShapeFmtWrite(4, false, false, (UInt32)prop.angle << 16); /* Angle */
                }
                if (prop.lineStyle > 0 && prop.lineStyle < 11)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineStyle, false, false, (UInt32)prop.lineStyle); /* lineStyle(0x01cd0?) */
                }
                if (prop.lineDash > 0)
                {
                    // A dash value of 3 is written as 2 and paired with an end-cap of 0 further
                    // down.
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineDashing, false, false, (UInt32)(prop.lineDash != 3 ? prop.lineDash : prop.lineDash - 1)); /* lineDashing */
                }
                // A width of 9525 is left out just like 0.
                if (prop.lineWidth > 0 && prop.lineWidth != 9525)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineWidth, false, false, prop.lineWidth); /* lineWidth(0x01cb0?) */
                }
                if (prop.lineForeColor > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineColor, false, false, prop.lineForeColor); /* lineColor */
                }
                if (prop.foreColor > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_fillColor, false, false, prop.foreColor); /* fillColor */
                }
                if (prop.lineDash == 3)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineEndCapStyle, false, false, 0);
                }

                // Names the blip by its number padded to five digits plus a NUL. Example: blipNo 3
                // gives ImageData00003 and a NUL, 15 characters or 30 bytes of UTF-16, the length
                // given to pibName.
                String bstr = String.Format("ImageData{0:D5}", blipNo) + new String((char)0, 1); /* 元データはBlipを利用している */
                // The SP atom has instance 75 and version 2; its body is the 8-byte FSP.
                spRecords.DrawFmtWrite((UInt16)0xF00A, (UInt16)(75 << 4 | 0x02), 8, fsp.GetBytes(), false); /* SP */

                optProps.DrawShapeFmtWrite(SHAPE_PID_pib, true, false, (UInt32)blipNo); /* analog pib */
                optProps.DrawShapeFmtWrite(SHAPE_PID_pibName, true, true, (UInt32)(bstr.Length * 2)); /* analog pibName */
                optProps.DrawBlockWrite((UInt32)(bstr.Length * 2), Encoding.Unicode.GetBytes(bstr));
            }
            else
            {
                // In shape mode blipNo is the shape type: a value whose low four bits are not 2 is
                // moved into the instance bits with version 2, while one already ending in 2 is
                // used as the whole header word. Example: 5 becomes 0x52, but 0x52 and 2 stay as
                // they are.
                int nBlipType = blipNo;
                if ((nBlipType & 0x000f) != 2)
                {
                    nBlipType = nBlipType << 4 | 2;
                }

                spRecords.DrawFmtWrite((UInt16)0xF00A, (UInt16)(Int16)(nBlipType), 8, fsp.GetBytes(), false); /* SP */

                if (TextLen > 0)
                {
                    UInt16 lt_sid = (UInt16)(0x80), lt_op = 0x8B;
                    optProps.DrawShapeFmtWrite(lt_sid, false, false, 0x02662320);
                    optProps.DrawShapeFmtWrite(lt_op, false, false, 0x0002);
                }

                optProps.DrawShapeFmtWrite(0x00BF, false, false, (0x0008 << 16) | 0x0008); /* FOPT */
                optProps.DrawShapeFmtWrite(SHAPE_PID_fillColor, false, false, 0x08000041);
                optProps.DrawShapeFmtWrite(SHAPE_PID_lineColor, false, false, 0x08000040);

                // This pairing writes property 0x1FF and then clears lineDash on the caller's
                // prop, so the lineDashing step below and any later use of prop see 0.
                if (prop.lineStyle == 0 && prop.lineDash == 255)
                {
                    optProps.DrawShapeFmtWrite(0x1FF, false, false, 0x180010);
                    prop.lineDash = 0;
                }

                if (prop.arrowStyleS > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineStartArrowhead, false, false, (UInt32)prop.arrowStyleS);
                }
                if (prop.arrowStyleE > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineEndArrowhead, false, false, (UInt32)prop.arrowStyleE);
                }
                // Each arrow size packs width and length as size = length * 3 + width. Example: 7
                // gives width 1 and length 2.
                optProps.DrawShapeFmtWrite(SHAPE_PID_lineStartArrowWidth, false, false, (UInt32)(prop.arrowSizeS % 3));
                optProps.DrawShapeFmtWrite(SHAPE_PID_lineStartArrowLength, false, false, (UInt32)(prop.arrowSizeS / 3));
                optProps.DrawShapeFmtWrite(SHAPE_PID_lineEndArrowWidth, false, false, (UInt32)(prop.arrowSizeE % 3));
                optProps.DrawShapeFmtWrite(SHAPE_PID_lineEndArrowLength, false, false, (UInt32)(prop.arrowSizeE / 3));

                if (prop.angle > 0 && prop.angle < 360)
                {
                    optProps.DrawShapeFmtWrite(4, false, false, (UInt32)prop.angle << 16); /* Angle */
                }
                if (prop.lineStyle > 0 && prop.lineStyle < 11)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineStyle, false, false, (UInt32)prop.lineStyle); /* lineStyle(0x01cd0?) */
                }
                if (prop.lineDash > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineDashing, false, false, (UInt32)(prop.lineDash != 3 ? prop.lineDash : prop.lineDash - 1)); /* lineDashing */
                }
                if (prop.lineWidth > 0 && prop.lineWidth != 9525)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineWidth, false, false, prop.lineWidth); /* lineWidth(0x01cb0?) */
                }
                if (prop.lineForeColor > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineColor, false, false, prop.lineForeColor); /* lineColor */
                }
                if (prop.foreColor > 0)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_fillColor, false, false, prop.foreColor); /* fillColor */
                }
                if (prop.isNoFill)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_NoFill, false, false, 0x00100000);
                }
                if (prop.lineDash == 3)
                {
                    optProps.DrawShapeFmtWrite(SHAPE_PID_lineEndCapStyle, false, false, 0);
                }
            }

            byte[] buff = optProps.GetBlockData();
            UInt32 size = (UInt32)optProps.GetDataLength();
            UInt32 count = (UInt32)optProps.dataCount;
            // In file mode optProps also holds the name block written by DrawBlockWrite, and the
            // count in the OPT header drops by one to leave it out.
            if (!!isFileMode)
            {
                count--;
            }
            spRecords.DrawFmtWrite((UInt16)0xF00B, (UInt16)((Int16)count << 4 | (Int16)0x03), size, buff, false); /* 画像描画情報(OPT) */

            IMAGEPOSITION pos = new IMAGEPOSITION();
            {
                prop.pos.CopyTo(ref pos);
                pos.wRsv1 = 2; /* 位置が変更されないようには2を設定しておく */
            }
            spRecords.DrawFmtWrite((UInt16)0xF010, (UInt16)((Int16)0 << 4 | (Int16)0x00), 18, pos.GetBytes(), false); /* ANCHOR（図形の位置情報） */
            spRecords.DrawFmtWrite((UInt16)0xF011, (UInt16)((Int16)0 << 4 | (Int16)0x00), 0, null, false); /* CLIENTDATA（ClientData） */

            // MSOsp wraps the start of spRecords, the SPCONTAINER header. The data length includes
            // that header, so without text it drops by 8 to the body size; with text those 8 bytes
            // stay for the CLIENTTEXTBOX atom appended later as its own record.
            MSOsp = new MSOFBH(spRecords.GetBlockData());
            {
                MSOsp.cbLength = (UInt32)spRecords.GetDataLength();
                if (TextLen <= 0)
                {
                    MSOsp.cbLength -= 8;
                }
                MSOsp.Update();
            }

            int imgnum = 0; /* シート毎のオブジェクト用リストレコード数を調べる */
            short rt = -1;         /* 変数 */
            short rd = -1;         /* 変数 */
            byte[] rb = null;      /* レコードデータ */
            UInt32 prevrd = 0;      /* 変数 */
            bool isBTRecord = false;/* 変数 */
            MSOFBH msofbh = new MSOFBH(); /* 変数 */
            list.Top();
            // The scan leaves rt, rd and rb holding the last record read, which the steps after
            // the loop use.
            while (list.SortedRead(ref rt, ref rd, ref rb, 0) == 0)
            {
                /* CONTINUEレコードのチェック */
                if (rt == XlsRecordId.RECORD_CONTINUE)
                {
                    // A CONTINUE is flagged only when the record before it was shorter than 8224
                    // bytes; after the loop a flagged final record counts as drawing data if it
                    // starts a shape container.
                    isBTRecord = (prevrd < 8224);
                }
                else
                {
                    isBTRecord = false;
                }
                /* シートのDRAWINGルール */
                if (rt == XlsRecordId.RECORD_OBJ)
                {
                    // The 16-bit value at offset 6 of each OBJ record is compared; the largest
                    // plus one goes into the new OBJ record at the same offset.
                    UInt16 sp = XlsBitConverter.ToUInt16(rb, 6);
                    if (sp > maxsh)
                    {
                        maxsh = sp;
                    }
                }
                // Every record of type 0x00ED is deleted; when the append position sat on it, it
                // moves to the following node so later appends still have a live node.
                if (rt == 0x00ED)
                {
                    XlsListNode nodeowner = list.nowNode;
                    XlsListNode prevnode = list.nextNode;
                    XlsListNode topnode = list.firstNode;
                    list.DeleteRecord(list.nowNode, (topnode == nodeowner ? null : list.prevNode));
                    if (list.appendNode == nodeowner)
                    {
                        list.appendNode = prevnode;
                    }
                }
                if (rt == XlsRecordId.RECORD_MSODRAWING)
                {
                    imgnum = 0;
                    // Same header walk as ImageLoad: containers are entered, atoms skipped, and an
                    // atom longer than the rest of the record stops it.
                    for (; imgnum < rd; imgnum += 8)
                    {
                        if (rb == null || rb.Length - imgnum < 8)
                        {
                            break;
                        }
                        msofbh.SetBytes(rb, imgnum);
                        switch (msofbh.fbt)
                        {
                            // Only the first DG, FDG, group and shape container headers are
                            // handled. MSOsp2, MSOsp3, MSOsp3gr and MSOspgr all take the one
                            // msofbh object, so after the loop they serve only as seen-or-not
                            // flags.
                            case 0xf002:
                                {
                                    if (MSOsp2 == null)
                                    {
                                        MSOsp2 = msofbh;
                                        // The DG container and, below, the first group container
                                        // grow by the whole new shape container, its length plus
                                        // 8.
                                        msofbh.cbLength += MSOsp.cbLength + 8;
                                        msofbh.Update();
                                    }
                                }
                                break;
                            case 0xf008:
                                {
                                    if (MSOsp3 == null)
                                    {
                                        MSOsp3 = msofbh;
                                        // The FDG body follows its 8-byte header; its shape count
                                        // and current shape ID both rise by one and become nSP and
                                        // id for the new shape.
                                        FDG existingFdg = new FDG(rb, imgnum + 8);
                                        existingFdg.csp++;
                                        existingFdg.spidCur++;
                                        existingFdg.Update();
                                        nSP = (Int32)existingFdg.csp;
                                        id = (Int32)existingFdg.spidCur;
                                        FSP newShapeFsp = new FSP();
                                        byte[] spBuff = spRecords.GetBlockData();
                                        // Offset 16 skips the SPCONTAINER and SP headers to reach
                                        // the FSP, whose spid then becomes the new id.
                                        newShapeFsp.SetBytes(spBuff, 16);
                                        newShapeFsp.spid = (UInt32)id;
                                        newShapeFsp.Update();
                                    }
                                }
                                break;
                            case 0xf003:
                                {
                                    if (MSOsp3gr == null)
                                    {
                                        MSOsp3gr = msofbh;
                                        msofbh.cbLength += MSOsp.cbLength + 8;
                                        msofbh.Update();
                                    }
                                }
                                break;
                            case 0xf004:
                                {
                                    if (MSOspgr == null)
                                    {
                                        MSOspgr = msofbh;
                                    }
                                }
                                break;
                            default:
                                break;
                        }
                        if (msofbh.ver != 0x000fU)
                        {
                            if (msofbh.cbLength > (uint)Math.Max(0, rd - imgnum - 8))
                            {
                                break;
                            }
                            imgnum += (int)msofbh.cbLength;
                        }
                    }
                }
                // prevrd keeps this record's length for the CONTINUE test on the next record.
                prevrd = (UInt32)rd;
            }
            byte[] temp = null;
            if (isBTRecord)
            {
                isBTRecord = false;
                // The mask keeps version and type and drops the instance, so the record must begin
                // with a shape container header (version 0xF, type 0xF004).
                if (rd >= 4 && (XlsBitConverter.ToUInt32(rb, 0) & 0xFFFF000F) == 0xF004000F)
                {
                    isBTRecord = true;
                }
            }
            // The last drawing record is removed here and appended again at the end, so that the
            // new shape records come before it; a record that opens the drawing container stays first.
            if ((rt == XlsRecordId.RECORD_MSODRAWING || isBTRecord) && !(rd >= 4 && (XlsBitConverter.ToUInt32(rb, 0) & 0xFFFF000F) == 0xF002000F))
            {
                // The bytes are copied before the record is deleted and are re-appended from temp,
                // as an MSODRAWING record of length rd, at the very end.
                temp = new byte[rd];
                Array.Copy(rb, temp, rd);
                XlsListNode nodeowner = list.nowNode;
                XlsListNode prevnode = list.nextNode;
                XlsListNode topnode = list.firstNode;
                list.DeleteRecord(list.nowNode, topnode == nodeowner ? null : list.prevNode);
                if (list.appendNode == nodeowner)
                {
                    list.appendNode = prevnode;
                }
            }

            if (MSOspgr == null) /* この場合はgroupがないので、情報を挿入する */
            {
                // No group container on the sheet yet: builds one holding an inner shape container
                // with SPGR and SP atoms, and counts that group shape in nSP. The group shape
                // takes id - 1, one below the new shape's ID.
                groupRecords.DrawFmtWrite((UInt16)0xF003, (UInt16)0x000F, 0, null, false); /* SPGRCONTAINER */
                groupRecords.DrawFmtWrite((UInt16)0xF004, (UInt16)0x000F, 0, null, false); /* SPCONTAINER */
                {
                    nSP++;
                }
                FSPGR fspgr = new FSPGR();
                groupRecords.DrawFmtWrite((UInt16)0xF009, (UInt16)0x0001, 16, fspgr.GetBytes(), false); /* SPGR */

                FSP groupFsp = new FSP();
                groupFsp.spid = (UInt32)(id - 1);
                groupFsp.grfPersistent = 0x05;
                groupRecords.DrawFmtWrite((UInt16)0xF00A, (UInt16)0x0002, 8, groupFsp.GetBytes(), false); /* SP */

                // The inner container is 8 + 8 + 24 + 16 = 56 bytes in total, so its body is 56 -
                // 16 = 40 after the two headers. The outer header, read from the start of
                // MSOspgr2.data, gets 56 + MSOsp.cbLength: 48 for the inner container plus 8 +
                // body for the new shape container.
                MSOspgr2 = new MSOFBH(groupRecords.GetBlockData(), 8);
                MSOspgr2.SetBytes(groupRecords.GetBlockData(), 8);
                MSOspgr2.cbLength = (UInt32)(groupRecords.GetDataLength() - 16);
                MSOspgr2.Update();
                MSOspgr2.SetBytes(MSOspgr2.data);
                MSOspgr2.cbLength = (UInt32)(groupRecords.GetDataLength() + (long)MSOsp.cbLength);
                MSOspgr2.Update();
            }

            if (MSOsp2 == null) /* 基本情報の挿入（これは一回だけ実行できる） */
            {
                // Only when the sheet has no DG container: adds one with a fresh FDG holding nSP
                // and id, followed by the group built above.
                dgRecords.DrawFmtWrite((UInt16)0xF002, (UInt16)0x000F, 0, null, false); /* DGCONTAINER */
                FDG fdg = new FDG();
                fdg.csp = (UInt32)nSP;
                fdg.spidCur = (UInt32)id;
                dgRecords.DrawFmtWrite((UInt16)0xF008, (UInt16)((Int16)1 << 4 | (Int16)0x00), 8, fdg.GetBytes(), false); /* FDG */

                MSOsp3 = new MSOFBH();
                MSOsp3.SetBytes(dgRecords.GetBlockData());
                // DG body = 16 for the FDG atom + the group's total of 8 + MSOspgr2.cbLength,
                // which is the same as 24 + MSOspgr2.cbLength. Example with MSOsp.cbLength 100:
                // group length 156, DG length 180.
                MSOsp3.cbLength = (UInt32)(dgRecords.GetDataLength() + (long)MSOspgr2.cbLength);
                MSOsp3.Update();
                // listEC is filled from the header objects' GetBytes so that the lengths set above
                // are what gets written.
                listEC.DrawBlockWrite((UInt32)dgRecords.GetDataLength(), MSOsp3.GetBytes());
                listEC.DrawBlockWrite((UInt32)groupRecords.GetDataLength(), MSOspgr2.GetBytes());
            }
            listEC.DrawBlockWrite((UInt32)spRecords.GetDataLength(), MSOsp.GetBytes());

            /* 描画用情報の挿入 */
            Int16 recType = (rt == XlsRecordId.RECORD_CONTINUE) ? rt : XlsRecordId.RECORD_MSODRAWING;
            // The new drawing record is a CONTINUE when the sheet's last record was a CONTINUE and
            // an MSODRAWING otherwise.
            list.SortedAppend(recType, (Int16)listEC.GetDataLength(), listEC.GetBlockData(), 0, 0, 0, 1, -1);
            if (isFileMode)
            {
                // The OBJ body carries maxsh + 1 as its fourth word, byte offset 6, where the scan
                // reads existing OBJ records; file mode writes 19 words (38 bytes), shape mode 13
                // words (26 bytes).
                UInt16[] us = new UInt16[]{
				    0x0015,
			        0x0012,
			        0x0008,
			        (UInt16)(maxsh + 1), /* 現存する最大のID+1 */
			        0x6011,
			        0, 0, 0, 0, 0, 0,
			        0x0007,
			        0x0002,
			        0xFFFF,
			        0x0008,
			        0x0002,
			        0, 0, 0
			    };
                Byte[] bt = new byte[2 * us.Length];
                imgnum = 0;
                foreach (UInt16 u in us)
                {
                    Array.Copy(BitConverter.GetBytes(u), 0, bt, imgnum, 2);
                    imgnum += 2;
                }
                list.SortedAppend(XlsRecordId.RECORD_OBJ, (Int16)(2 * us.Length), bt, 0, 0, 0, 1, -1);
            }
            else
            {
                UInt16[] us = new UInt16[]{
				    0x0015,
			        0x0012,
			        (UInt16)30,
			        (UInt16)(maxsh + 1), /* 現存する最大のID+1 */
			        0x6011,
			        0, 0, 0, 0, 0, 0, 0, 0
			    };
                Byte[] bt = new byte[2 * us.Length];
                imgnum = 0;
                foreach (UInt16 u in us)
                {
                    Array.Copy(BitConverter.GetBytes(u), 0, bt, imgnum, 2);
                    imgnum += 2;
                }
                list.SortedAppend(XlsRecordId.RECORD_OBJ, (Int16)(2 * us.Length), bt, 0, 0, 0, 1, -1);
            }

            if (TextLen > 0)
            {
                listEC = new XlsListImage();
                spRecords = new XlsListImage();
                groupRecords = new XlsListImage();
                dgRecords = new XlsListImage();
                optProps = new XlsListImage();
                fsp.spid = (UInt32)id;
                fsp.grfPersistent = 0x0A00;
                // Text goes after the shape: a separate drawing record with an empty CLIENTTEXTBOX
                // atom, then a TXO record, the text in CONTINUE records and the formatting runs.
                spRecords.DrawFmtWrite((UInt16)0xF00D, (UInt16)((Int16)0 << 4 | (Int16)0x00), 0, null, false); /* CLIENTTEXTBOX */
                MSOsp = new MSOFBH(spRecords.GetBlockData());
                listEC.DrawBlockWrite((UInt32)spRecords.GetDataLength(), MSOsp.GetBytes());
                recType = (rt == XlsRecordId.RECORD_CONTINUE) ? rt : XlsRecordId.RECORD_MSODRAWING;
                list.SortedAppend(recType, (Int16)listEC.GetDataLength(), listEC.GetBlockData(), 0, 0, 0, 1, -1);

                TXO txo = new TXO();
                txo.grbit = (UInt16)(prop.textGrbit != 0 ? prop.textGrbit : 0x0212);
                txo.rot = (Int16)prop.text_rot;
                txo.cchText = (Int16)TextLen;
                txo.cbRuns = 16;
                /* String */
                rb = new byte[TextLen * 2 + 1];
                // Each text piece starts with flag byte 1 before its UTF-16 bytes; rb here only
                // sets textlength to 2 bytes per character.
                rb[0] = 0x01;
                Array.Copy(Encoding.Unicode.GetBytes(prop.textBoxStr), 0, rb, 1, TextLen * 2);
                UInt16[] runs = new UInt16[] { 
			        0x0000, 
			        prop.textFontNo, 
			        0, 0, 
			        (UInt16)TextLen, 
			        0, 0, 0 
			    };
                list.SortedAppend(XlsRecordId.RECORD_TXO, (Int16)18, txo.GetBytes(), 0, 0, 0, 1, -1);
                {
                    Int32 textlength = (rb.Length - 1), counter = 0;
                    Byte[] textChunk = null;

                    // Splits the text into CONTINUE records of the flag plus at most 8222 text
                    // bytes, an even count so no character is cut. Example: 5000 characters are
                    // 10000 bytes, sent as 8222 and 1778.
                    while (true)
                    {
                        Int32 diff = (textlength - counter);
                        if (diff == 0)
                        {
                            break;
                        }
                        else if (diff > 8224 - 1)
                        {
                            textChunk = new Byte[8224 - 1];
                            textChunk[0] = 0x01;
                            Array.Copy(Encoding.Unicode.GetBytes(prop.textBoxStr), counter, textChunk, 1, 8224 - 2);
                            counter += 8224 - 2;
                        }
                        else
                        {
                            textChunk = new Byte[diff + 1];
                            textChunk[0] = 0x01;
                            Array.Copy(Encoding.Unicode.GetBytes(prop.textBoxStr), counter, textChunk, 1, diff);
                            counter += diff;
                        }
                        list.SortedAppend(XlsRecordId.RECORD_CONTINUE, (Int16)textChunk.Length, textChunk, 0, 0, 0, 1, -1);
                    }
                }

                // Two 8-byte runs, the 16 bytes cbRuns states: position 0 with prop.textFontNo,
                // then position TextLen with font 0.
                rb = new byte[2 * runs.Length];
                imgnum = 0;
                foreach (UInt16 u in runs)
                {
                    Array.Copy(BitConverter.GetBytes(u), 0, rb, imgnum, 2);
                    imgnum += 2;
                }
                list.SortedAppend(XlsRecordId.RECORD_CONTINUE, (Int16)rb.Length, rb, 0, 0, 0, 1, -1);
            }

            if (temp != null)
            {
                // The drawing record removed after the scan goes back last, behind every record
                // added here.
                list.SortedAppend(XlsRecordId.RECORD_MSODRAWING, rd, temp, 0, 0, 0, 1, -1);
            }
        }

    }

}

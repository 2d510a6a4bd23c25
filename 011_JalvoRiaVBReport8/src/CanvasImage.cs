/*
 * Holds one image's raw bytes with its type, sheet number, position, offsets and size.
 */
using System;

namespace JalvoRia.VBReport8 {
      public class CanvasImage {
			public Type imageType;
			public byte[] imageBinary;
      public Int32 x, y, sheetNo, offsetX, offsetY;
      public Int32 width;
      public Int32 height; 
      public CanvasImage() {}

	}
}

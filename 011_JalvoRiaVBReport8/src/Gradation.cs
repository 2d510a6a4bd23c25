/*
 * Stores a list of percentage/colour stops and a packed type code, then renders the gradient by
 * asking a Draw object to paint one band for each pair of adjacent stops. Callers append stops
 * with Add and set the code with SetType before calling Draw, which reads both from the private
 * arrays and field. Draw splits the code into a pattern field and a direction field, picks a
 * selector constant that is passed through to DrawGradation2, and maps each pair's percentages
 * onto band bounds according to the direction.
 */
using System.Drawing;

namespace JalvoRia.VBReport8 {
	public class Gradation {
		/// <summary>
		/// The pattern occupies bits 5 to 7 of the type code; any value other than the six listed,
		/// including zero, makes Draw paint nothing.
		/// </summary>
		const int PatternMask = 0xE0;
		const int PatternH = 0x20;
		const int PatternHStroke = 0x40;
		const int PatternV = 0x60;
		const int PatternVStroke = 0x80;
		const int PatternEL = 0xA0;
		const int PatternER = 0xC0;

		/// <summary>
		/// The direction occupies bits 20 and 21, so the four values below are every possible
		/// result of the mask.
		/// </summary>
		const int DirectionMask = 0x300000;
		const int DirectionForward = 0x000000;
		const int DirectionReverse = 0x100000;
		const int DirectionCenterOut = 0x200000;
		const int DirectionCenterIn = 0x300000;

		/// <summary>
		/// Selector values passed unchanged to DrawGradation2; the two elliptical patterns use
		/// different selectors, 5 and 9.
		/// </summary>
		const uint GradH = 1u;
		const uint GradHStroke = 2u;
		const uint GradV = 3u;
		const uint GradVStroke = 4u;
		const uint GradEllipse = 5u;
		const uint GradEllipse2 = 9u;

		int itemCount;
		int gradationType;
		/// <summary>
		/// Fixed capacity of 100 stops, and itemCount is the number filled so far.
		/// </summary>
		byte[] perArray;
		Color[] colorArray;
		
		public Gradation() {
			itemCount = gradationType = 0;
			perArray = new byte[100];
			colorArray = new Color[100];
		}
		/// <summary>
		/// Appends in call order without sorting, so bands are formed from consecutive calls; a
		/// 101st call throws IndexOutOfRangeException.
		/// </summary>
		public void Add(byte per, Color color) {
			perArray[itemCount] = per;
			colorArray[itemCount] = color;
			itemCount++;
		}
		/// <summary>
		/// The code is stored as given and only decoded by Draw through the two masks.
		/// </summary>
		public void SetType(int type) {
			gradationType = type;
		}
		/// <summary>
		/// With fewer than two stops every loop runs zero times and nothing is drawn.
		/// </summary>
		public void Draw(Draw draw, Rectangle rc, Point[] pt) {
			int i;
			switch(gradationType&PatternMask) {
			case PatternH:
				switch(gradationType&DirectionMask) {
				case DirectionForward:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				// Mirrors the range and swaps the colours: stops 0 and 30 give a band from 70 to
				// 100 running from the second colour to the first.
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, 100-perArray[i], 100-perArray[i-1], colorArray[i], colorArray[i-1]);
					break;
				// Halves each percentage with integer division and paints two mirrored halves:
				// stops 0 and 100 give 50 to 100 from the last colour to the first, then 0 to 50
				// from the first to the last, so the first colour lies at both edges.
				case DirectionCenterOut:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, 100-perArray[i]/2, 100-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, perArray[i-1]/2, perArray[i]/2, colorArray[i-1], colorArray[i]);
					break;
				// Halves and offsets from 50: stops 0 and 100 give 50 to 100 and 0 to 50, with the
				// first colour at 50 and the last at both ends; an odd percentage such as 25
				// becomes 12.
				case DirectionCenterIn:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, 50+perArray[i-1]/2, 50+perArray[i]/2, colorArray[i-1], colorArray[i]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradH, 50-perArray[i]/2, 50-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					break;
				}
				break;
			case PatternHStroke:
				switch(gradationType&DirectionMask) {
				case DirectionForward:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, 100-perArray[i], 100-perArray[i-1], colorArray[i], colorArray[i-1]);
					break;
				case DirectionCenterOut:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, 100-perArray[i]/2, 100-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, perArray[i-1]/2, perArray[i]/2, colorArray[i-1], colorArray[i]);
					break;
				case DirectionCenterIn:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, 50+perArray[i-1]/2, 50+perArray[i]/2, colorArray[i-1], colorArray[i]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradHStroke, 50-perArray[i]/2, 50-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					break;
				}
				break;
			case PatternV:
				switch(gradationType&DirectionMask) {
				case DirectionForward:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, 100-perArray[i], 100-perArray[i-1], colorArray[i], colorArray[i-1]);
					break;
				case DirectionCenterOut:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, 100-perArray[i]/2, 100-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, perArray[i-1]/2, perArray[i]/2, colorArray[i-1], colorArray[i]);
					break;
				case DirectionCenterIn:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, 50+perArray[i-1]/2, 50+perArray[i]/2, colorArray[i-1], colorArray[i]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradV, 50-perArray[i]/2, 50-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					break;
				}
				break;
			case PatternVStroke:
				switch(gradationType&DirectionMask) {
				case DirectionForward:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, 100-perArray[i], 100-perArray[i-1], colorArray[i], colorArray[i-1]);
					break;
				case DirectionCenterOut:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, 100-perArray[i]/2, 100-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, perArray[i-1]/2, perArray[i]/2, colorArray[i-1], colorArray[i]);
					break;
				case DirectionCenterIn:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, 50+perArray[i-1]/2, 50+perArray[i]/2, colorArray[i-1], colorArray[i]);
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradVStroke, 50-perArray[i]/2, 50-perArray[i-1]/2, colorArray[i], colorArray[i-1]);
					break;
				}
				break;
			case PatternEL:
				switch(gradationType&DirectionMask) {
				// All four directions pass the same unmapped bounds, so the direction field has no
				// effect on this pattern.
				case DirectionForward:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradEllipse, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradEllipse, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionCenterOut:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradEllipse, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				case DirectionCenterIn:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradEllipse, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				}
				break;
			case PatternER:
				switch(gradationType&DirectionMask) {
				// Walks the pairs from last to first with mirrored bounds, so stops 0 and 40 give
				// one band from 60 to 100 running from the second colour to the first.
				case DirectionForward:
					for(i=itemCount-1; i>=1; i--)
						draw.DrawGradation2(rc, pt, GradEllipse2, 100-perArray[i], 100-perArray[i-1], colorArray[i], colorArray[i-1]);
					break;
				// Reverse keeps stop order and unmapped bounds; the two centre directions have no
				// case here and draw nothing for this pattern.
				case DirectionReverse:
					for(i=1; i<itemCount; i++)
						draw.DrawGradation2(rc, pt, GradEllipse2, perArray[i-1], perArray[i], colorArray[i-1], colorArray[i]);
					break;
				}
				break;
			}
		}
	}
}

/*
 * Gives the direction from the first point to the second in degrees, counterclockwise from the
 * positive x axis.
 */
using System;

namespace Obmevel.WMF
{
	public class Utils
	{
		public static float Angle(float x1, float y1, float x2, float y2)
		{
			float x = x2 - x1;
			float y = y2 - y1;
			
			if (x==0f && y>0f)
			{
				return 90f;
			}

			if (x==0f && y<0f)
			{
				return 270f;
			}

			// Quadrant corrections follow: (0,0) to (-1,1) gives 135.
			double ny = Math.Atan((float)Math.Abs(y/x));

			if (y>0 && x<0)
			{
				ny = Math.PI - ny;
		
			}
			if (y<0 && x<0)
			{
				ny = Math.PI + ny;
			}

			if (y<0 && x>0)
			{
				ny = Math.PI*2f - ny;
			}

			return (float)((ny*180d)/Math.PI);
		}
	}
}

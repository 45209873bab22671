	/* Routines to generate random numbers (bytes) */
	/* The random number seed is implicitly passed around in the
	*  Ranidx and Ranbuf[] variables.
	*/

namespace ValvoVex.Licensing
{
    public class MRRRan
    {
	/// <summary>
	/// Additive lagged generator over a 15-byte ring.
	/// </summary>
	private const int RANBUFSIZE = 15;
	private const int RANLAG1 = 9;
	private const int RANLAG2 = 14;


	private int Ranidx;
	private byte[] Ranbuf;

	/// <summary>
	/// Fixed starting ring; SetSeed mixes into it rather than replacing it.
	/// </summary>
	public MRRRan()
	{
	    Ranidx = 0;
	    Ranbuf = new byte[RANBUFSIZE];
	    Ranbuf[0] = (byte)(0);
	    Ranbuf[1] = (byte)(0);
	    Ranbuf[2] = (byte)(0);
	    Ranbuf[3] = (byte)(0);
	    Ranbuf[4] = (byte)(88);
	    Ranbuf[5] = (byte)(37);
	    Ranbuf[6] = (byte)(189);
	    Ranbuf[7] = (byte)(56);
	    Ranbuf[8] = (byte)(237);
	    Ranbuf[9] = (byte)(22);
	    Ranbuf[10] = (byte)(130);
	    Ranbuf[11] = (byte)(114);
	    Ranbuf[12] = (byte)(38);
	    Ranbuf[13] = (byte)(140);
	    Ranbuf[14] = (byte)(201);
	}


	/* Set the seed for the random number ring and
	 * set up the work buffer
	 */
	public void SetSeed(byte[] inbytes)
	{
	    int i;
	    for (i = 0; i < inbytes.Length; i++)
	    {
		// Bytes past 15 wrap and XOR again into the ring; an empty seed leaves the state
		// unchanged, and Ranidx is not reset.
		Ranbuf[i % RANBUFSIZE] ^= inbytes[i];
	    }
	}


	public byte GenRan()
	{
	    int bi;
	    int xidx1;
	    int xidx2;
	    Ranidx--;
	    // The index walks downward and wraps from 0 to 14, so the first call uses slot 14.
	    if (0 > Ranidx) { Ranidx = RANLAG2; }
	    xidx1 = Ranidx + RANLAG1;
	    // Both lags are taken mod 15; for Ranidx 14, xidx1 is 8 and xidx2 is 13.
	    if (xidx1 >= RANBUFSIZE) { xidx1 -= RANBUFSIZE; }
	    xidx2 = Ranidx + RANLAG2;
	    if (xidx2 >= RANBUFSIZE) { xidx2 -= RANBUFSIZE; }

	    // The mask applies to the whole sum, giving addition mod 256.
	    Ranbuf[Ranidx] = (byte)(( 0xFF & Ranbuf[xidx1] + Ranbuf[xidx2] + Ranbuf[Ranidx])); 

	    return Ranbuf[Ranidx];
	}
    }
}

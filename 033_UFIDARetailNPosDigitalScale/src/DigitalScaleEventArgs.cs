/*
 * Carries one scale reading to DigitalScaleDataChangeEvent listeners: net and tare as text, plus
 * stability, zero and tare flags.
 */
using System;

namespace UFIDA.Retail.NPos.DigitalScale
{
	public class DigitalScaleEventArgs : EventArgs
	{

	    private bool isStable;

	    private bool isTare;

	    /// <summary>
	    /// Defaults to true, and the serial scale never sets the flags, so its events report IsZero
	    /// true and IsStable false.
	    /// </summary>
	    private bool isZero = true;

	    private string tare= string.Empty;

	    private string net = string.Empty;

	    public bool IsStable
	    {
	        get
	        {
	            return isStable;
	        }
	        set
	        {
	            this.isStable = value;
	        }
	    }

	    public bool IsZero
	    {
	        get
	        {
	            return isZero;
	        }
	        set
	        {
	            this.isZero = value;
	        }
	    }

	    public bool IsTare
	    {
	        get
	        {
	            return isTare;
	        }
	        set
	        {
	            this.isTare = value;
	        }
	    }

	    public string Tare
	    {
	        get
	        {
	            return tare;
	        }
	        set
	        {
	            this.tare = value;
	        }
	    }

	    public string Net
	    {
	        get
	        {
	            return net;
	        }
	        set
	        {
	            this.net = value;
	        }
	    }
	}
}

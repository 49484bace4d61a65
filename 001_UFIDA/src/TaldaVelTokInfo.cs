/*
 * Holds one record of eight string values and two DateTime values, exposed as read/write
 * properties with no logic, validation or conversion.
 */
using System;

/// <summary>
///TaldaVelTokInfo 的摘要说明
/// </summary>
public class TaldaVelTokInfo
{
    /// <summary>
    /// The empty constructor leaves every string field null and both DateTime fields at
    /// DateTime.MinValue until a caller sets them.
    /// </summary>
    public TaldaVelTokInfo()
    {
    }

    private string fintCategory;
    private string fchrWid;
    private string fchrAppid;
    private string fchrAppname;
    /// <summary>
    /// This value is stored and returned exactly as set, with no masking.
    /// </summary>
    private string fchrSecret;
    private string fchraccesstoken;
    private string fchrBrandID;
    /// <summary>
    /// fbitOffsysUsed is typed as string, so callers pass and compare text rather than a Boolean.
    /// </summary>
    private string fbitOffsysUsed;
    private DateTime fdtmLastModifyTime;
    private DateTime fdtmCreateTime;

    public string FintCategory
    {
        get { return fintCategory; }
        set { fintCategory = value; }
    }

    public string FchrWid
    {
        get { return fchrWid; }
        set { fchrWid = value; }
    }

    public string FchrAppid
    {
        get { return fchrAppid; }
        set { fchrAppid = value; }
    }

    public string FchrAppname
    {
        get { return fchrAppname; }
        set { fchrAppname = value; }
    }

    public string FchrSecret
    {
        get { return fchrSecret; }
        set { fchrSecret = value; }
    }

    public string Fchraccesstoken
    {
        get { return fchraccesstoken; }
        set { fchraccesstoken = value; }
    }

    public string FchrBrandID
    {
        get { return fchrBrandID; }
        set { fchrBrandID = value; }
    }

    public string FbitOffsysUsed
    {
        get { return fbitOffsysUsed; }
        set { fbitOffsysUsed = value; }
    }

    public DateTime FdtmLastModifyTime
    {
        get { return fdtmLastModifyTime; }
        set { fdtmLastModifyTime = value; }
    }

    public DateTime FdtmCreateTime
    {
        get { return fdtmCreateTime; }
        set { fdtmCreateTime = value; }
    }
}

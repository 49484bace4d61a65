using System.Collections;

/// <summary>
/// The extension object handed to the NC stylesheets (urn:selsaro_retail_2_u8scm): it carries the
/// organization's parameters for the transform.
/// </summary>
public class XslExtObjectForNC
{
    private Hashtable parameters;

    public void Init(Hashtable parameters)
    {
        this.parameters = parameters;
    }

    /// <summary>A parameter of the organization, or an empty string.</summary>
    public string GetParam(string name)
    {
        return parameters != null && parameters.Contains(name) && parameters[name] != null ? parameters[name].ToString() : string.Empty;
    }

    public void Release()
    {
        parameters = null;
    }
}

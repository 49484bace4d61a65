/*
 * Defines a COM interface with a fixed Guid whose single method, dispatch id 1, posts XML and a
 * token to a service URL and hands errors back through strError.
 */
using System;
using System.Runtime.InteropServices;
 
namespace UFIDA.U8.RM.Lib.Business.U8RM_TaldaVel
{
    [Guid("9D6B27F6-99C1-215B-11E2-99A7D2DAF167")]
    public interface IEinvoiceInferface
    {
        [DispId(1)]
        string EinvoicePostToServer(string serviceUrl, string inXml, string token, ref string strError);
    }
}

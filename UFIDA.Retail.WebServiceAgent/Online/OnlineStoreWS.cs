/*
 * SOAP client proxy for a GetResult(handlerID, queryXml) web method that returns a string and can
 * be called synchronously or asynchronously. The asynchronous path reports through the
 * GetResultCompleted event, whose arguments carry the string result or the error.
 */
using System.ComponentModel;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace UFIDA.Retail.WebServiceAgent.Online
{
    public delegate void GetResultCompletedEventHandler(object sender, GetResultCompletedEventArgs e);

    /// <summary>
    /// Client proxy of the head office's OnlineStore.asmx: GetResult(handlerID, queryXml), at once
    /// or in the background.
    /// </summary>
    [WebServiceBinding(Name = "OnlineStoreWSSoap", Namespace = "http://tempuri.org/")]
    public class OnlineStoreWS : SoapHttpClientProtocol
    {
        /// <summary>
        /// Created on the first asynchronous call and reused afterwards, so every call routes its
        /// completion through OnGetResultCompleted.
        /// </summary>
        private SendOrPostCallback getResultCompleted;

        public event GetResultCompletedEventHandler GetResultCompleted;

        [SoapDocumentMethod("http://tempuri.org/GetResult", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public string GetResult(string handlerID, string queryXml)
        {
            // Invoke returns the response values as an array whose first element is the method's
            // return value.
            return (string)this.Invoke("GetResult", new object[] { handlerID, queryXml })[0];
        }

        public void GetResultAsync(string handlerID, string queryXml)
        {
            this.GetResultAsync(handlerID, queryXml, null);
        }

        public void GetResultAsync(string handlerID, string queryXml, object userState)
        {
            if (this.getResultCompleted == null)
            {
                this.getResultCompleted = new SendOrPostCallback(this.OnGetResultCompleted);
            }
            // InvokeAsync returns at once, and completion is delivered through the synchronization
            // context current at this call, such as the UI thread in a forms app.
            this.InvokeAsync("GetResult", new object[] { handlerID, queryXml }, this.getResultCompleted, userState);
        }

        private void OnGetResultCompleted(object arg)
        {
            // With no subscriber, the result and any error are discarded.
            if (this.GetResultCompleted != null)
            {
                InvokeCompletedEventArgs invokeArgs = (InvokeCompletedEventArgs)arg;
                this.GetResultCompleted(this, new GetResultCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    public class GetResultCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetResultCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                // Reading Result after a failed or cancelled call throws instead of returning, so
                // handlers should check Error first.
                this.RaiseExceptionIfNecessary();
                return (string)this.results[0];
            }
        }
    }
}

namespace UFIDA.Retail.BackendSystem {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")]
    public delegate void ReadDataEntryCompletedEventHandler(object sender, ReadDataEntryCompletedEventArgs e);
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")]
    public delegate void WriteDataEntryCompletedEventHandler(object sender, WriteDataEntryCompletedEventArgs e);
}

/*
 * Contract for a parser set up by connection, template and parent condition, whose DoParse yields
 * a bool plus DataSet and error text.
 */
using System.Data;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    public interface IRefParser
    {
        string ConnectString{get;set;}
        string TemplateID{get;set;}
        string ParentCondition{get;set;}
        bool DoParse(string sInput, out DataSet oOutput, out string sError);
    }
}

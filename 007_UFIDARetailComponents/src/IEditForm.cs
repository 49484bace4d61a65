/*
 * Contract for a form exposing a settable Text and a settable HasChanged flag.
 */
namespace UFIDA.Retail.Components
{
    public interface IEditForm
    {
        string Text { get; set; }
        bool HasChanged { get; set; }
    }
}

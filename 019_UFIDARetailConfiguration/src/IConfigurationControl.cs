namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// A page of the configuration wizard: its title and help text, loading the current settings
    /// into the page, restoring them, and writing the page's values back to AppConfig.
    /// </summary>
    public interface IConfigurationControl
    {
        string Title { get; }

        string HelpText { get; }

        void LoadConfiguration();

        /// <summary>
        /// Checks the input and writes it to AppConfig; false keeps the wizard on the page.
        /// </summary>
        bool Configure();

        void Reset();
    }

    /// <summary>
    /// A page whose changes take effect only after the program starts again.
    /// </summary>
    public interface IConfigurationControlRestartable
    {
        bool NeedRestart { get; set; }

        bool MustRestart { get; set; }
    }
}

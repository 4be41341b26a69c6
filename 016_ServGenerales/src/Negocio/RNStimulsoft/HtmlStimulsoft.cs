namespace ServGenerales.Negocio.RNStimulsoft
{
    /// <summary>
    /// The HTML that the report server renders for getHtmlFromStimulsofServer.
    /// </summary>
    public class HtmlStimulsoft
    {
        public string Html { get; set; }
    }
}

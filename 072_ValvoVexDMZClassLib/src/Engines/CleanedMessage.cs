namespace ValvoVex.DMZ.ClassLib
{
    public partial class CleanedMessage
    {
        /// <summary>Whether cleaning changed the text.</summary>
        public bool IsChanged => Text != Original;

        /// <summary>The text as a CleanedMessage gives it (cleaned when <paramref name="clean"/> is set).</summary>
        public static string GetCleanedValue(string text, bool clean) => new CleanedMessage(text, clean).Value;
    }
}

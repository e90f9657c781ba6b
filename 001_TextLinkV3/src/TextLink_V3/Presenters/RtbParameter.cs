namespace TextLink_V3.Presenters
{
    // The editor's RTF and selection, handed between presenter and model.
    public class RtbParameter
    {
        public string Rtf { get; private set; }
        public int SelectionStart { get; private set; }
        public int SelectionLength { get; private set; }

        public RtbParameter(string rtf, int selectionStart, int selectionLength)
        {
            Rtf = rtf;
            SelectionStart = selectionStart;
            SelectionLength = selectionLength;
        }
    }
}

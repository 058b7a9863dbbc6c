/*
 * Pairs each header layout choice with its display label, and headerTypeItems holds one entry per
 * HeaderType value in declaration order. ToString returns the label, so an item shows as its name
 * wherever it is turned into text.
 */
namespace ExcelUnitRibbon
{
    class HeaderTypeItem
    {
        internal enum HeaderType
        {
            NoHeader,
            CompoundHeader,
            PropHeader,
            Both,
            Combined
        }

        internal HeaderType type;
        internal string name;

        public override string ToString()
        {
            return name;
        }

        public static HeaderTypeItem[] headerTypeItems = new HeaderTypeItem[]
        {
            new HeaderTypeItem(){ type = HeaderType.NoHeader, name = "No header"},
            new HeaderTypeItem(){ type = HeaderType.CompoundHeader, name = "Compound header"},
            new HeaderTypeItem(){ type = HeaderType.PropHeader, name = "Property header"},
            new HeaderTypeItem(){ type = HeaderType.Both, name = "Both"},
            new HeaderTypeItem(){ type = HeaderType.Combined, name = "Combined"}
        };
    }
}

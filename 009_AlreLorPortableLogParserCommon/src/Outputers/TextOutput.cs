using System.IO;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public abstract class TextOutput : CommonOutputer
    {
        protected TextWriter TextWriter { get; set; }
    }
}

/*
 * Outputer that adds nothing, so both OutputerWriter overloads throw.
 */
namespace AlreLor.PortableLogParser.Common.Outputers
{
    public class DefaultOutputer : OutputerBase
    {

    }
}

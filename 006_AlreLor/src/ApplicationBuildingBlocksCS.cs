/*
 * The assembly's own namespace, which C# callers import.
 */
namespace AlreLor.ApplicationBuildingBlocksCS
{
    public static class AssemblyName
    {
        public const string Name = "AlreLor.ApplicationBuildingBlocksCS";
    }
}

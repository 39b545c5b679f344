/*
 * The assembly's own namespace, which C# callers import.
 */
namespace AlreLor.ApplicationBuildingBlocksCS
{
    public static class BuildingBlocksAssembly
    {
        public const string Name = "AlreLor.ApplicationBuildingBlocksCS";
    }
}

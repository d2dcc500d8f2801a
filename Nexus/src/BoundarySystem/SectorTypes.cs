namespace Nexus.BoundarySystem
{
    /// <summary>
    /// Values are implicit (0, 1, 2, 3), so reordering members changes any stored or sent value.
    /// </summary>
    public enum SectorTypes
    {
        [System.ComponentModel.Description("Lobby Sector")] LobbyServer,
        [System.ComponentModel.Description("Normal Sector")] NormalSector,
        [System.ComponentModel.Description("General Sector")] GeneralSpaceSector,
        [System.ComponentModel.Description("Space Sector")] Space
    }
}

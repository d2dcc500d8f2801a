// Namespaces that files of the plug-in import but that hold no types of their own.
namespace Nexus.GridEntities { }
namespace Nexus.Transport { }
namespace Nexus.SectorSystem { }
namespace Nexus.Entities { }
namespace Nexus.Pools { }
namespace Nexus.NotificationSystem { }
namespace Nexus.Networking { }
namespace Nexus.SectorTransfer { }
namespace ServerNetwork.Threading { }
namespace ServerNetwork.Entities { }

namespace PelvaRen.Dtos
{
    public enum LoRaType
    {
        UNKNOWN,
        STANDALONE,
        VALVE_CONFIG
    }

    // The LoRa node-id layout of the site (005 CGlobal.vb). Old scheme "a/b/c/d": a bits 21-23, b bits 16-20,
    // group c bits 8-15, node d bits 0-7. New scheme (the modes): node id bits 16-21 over bits 0-7, sub id bits 22-23,
    // part0 bits 8-10, part1 bit 14, part3 bit 15, part4 bits 11-13.
    public static class Utility
    {
        public const int GROUP_PART = 0xFF00;
        public const int GROUP_NODE_PART = 0xFFFF;
        public const int NODE_ONLY_PART = 0x3F00FF;
        public const int SUB_NODE_PART = 0xFF00FF;

        public static int GetLoRaNodeID(int nodeID, LoRaType type)
        {
            return type == LoRaType.UNKNOWN ? nodeID & 0xFF : ((nodeID >> 8) & 0x3F00) | (nodeID & 0xFF);
        }

        public static int GetLoRaGroupID(int nodeID, LoRaType type)
        {
            return type == LoRaType.UNKNOWN ? (nodeID >> 8) & 0xFF : (nodeID >> 8) & 0x7;
        }

        public static int GetLoRaSubID(int nodeID, LoRaType type)
        {
            return type == LoRaType.UNKNOWN ? (nodeID >> 16) & 0x1F : (nodeID >> 22) & 0x3;
        }

        public static string GetLoRaDeviceAddressStr(int nodeID, LoRaType type)
        {
            if (type == LoRaType.UNKNOWN)
                return string.Join("/", (nodeID >> 21) & 0x7, (nodeID >> 16) & 0x1F, GetLoRaGroupID(nodeID, type), GetLoRaNodeID(nodeID, type));
            int byte2 = (nodeID >> 8) & 0xFF;
            return string.Join("/", GetLoRaGroupID(nodeID, type), ((byte2 >> 6) & 0x1) + 1, GetLoRaNodeID(nodeID, type),
                (byte2 >> 7) & 0x1, (byte2 >> 3) & 0x7, GetLoRaSubID(nodeID, type));
        }
    }
}

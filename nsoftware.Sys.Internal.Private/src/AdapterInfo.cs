/*
 * Flattens one network adapter record, either an IP_ADAPTER_INFO or an IP_ADAPTER_ADDRESSES, into
 * public string, int and bool fields. The constructor picks a parser by runtime type. Each parser
 * copies the identity fields, formats the hardware address as dash-separated hex, then walks the
 * record's linked lists. Multi-valued results such as DNS servers, gateways and extra addresses
 * are joined with single spaces. Fields a parser does not fill keep their defaults: empty strings,
 * zero, false, and the lease strings built from DATE_OFFSET.
 */
using System;
using System.Net;
using System.ComponentModel;

#pragma warning disable 1591

namespace nsoftware.Sys.Internal.Private
{

    [EditorBrowsable(EditorBrowsableState.Never)]
    public class AdapterInfo {

        /// <summary>
        /// Only the IP_ADAPTER_INFO path sets ComboIndex; the other path leaves it at 0.
        /// </summary>
        public int ComboIndex = 0;
        public string AdapterName = "";
        public string Description = "";
        public string PhysicalAddress = "";
        public int Index = 0;
        public int AdapterType = 0;
        public bool DhcpEnabled = false;

        public string IpAddress = "";
        public string IpV6Address = "";
        public string SubnetMask = "";
        public string OtherIPAddresses = "";

        public string Gateways = "";
        public string DhcpServers = "";
        public string DnsServers = "";

        public bool UsesWINS = false;
        public string PrimaryWINSServer = "";
        public string SecondaryWINSServer = "";

        /// <summary>
        /// Both lease strings default to a DateTime of IP_ADAPTER_INFO.DATE_OFFSET ticks. The
        /// IP_ADAPTER_ADDRESSES path never assigns LeaseObtained, so it keeps this default there.
        /// </summary>
        public string LeaseObtained = new DateTime(IP_ADAPTER_INFO.DATE_OFFSET).ToString();
        public string LeaseExpires = new DateTime(IP_ADAPTER_INFO.DATE_OFFSET).ToString();

        public int ZoneId = 0;

        /// <summary>
        /// Any other object, including null, matches neither type test and leaves every field at
        /// its default.
        /// </summary>
        public AdapterInfo(Object adapterInfo) {
      
            if(adapterInfo is IP_ADAPTER_INFO) {
                ParseAdapterInfo(((IP_ADAPTER_INFO)adapterInfo));
            } else if (adapterInfo is IP_ADAPTER_ADDRESSES) {
                ParseAdapterAddresses(((IP_ADAPTER_ADDRESSES)adapterInfo));
            }
        }

        private void ParseAdapterAddresses(IP_ADAPTER_ADDRESSES adapterInfo) {
      
            AdapterName = adapterInfo.AdapterName;
            AdapterType = adapterInfo.IfType;
            Description = adapterInfo.Description;

            byte[] addr = adapterInfo.PhysicalAddress;
            System.Text.StringBuilder mac = new System.Text.StringBuilder();
            for(int i = 0; i < adapterInfo.PhysicalAddressLength; i++) {
                // Each byte becomes two uppercase hex digits, padded with a leading 0 below 16 and
                // preceded by a dash after the first. For example, bytes 0x0A, 0x1B give "0A" then
                // "-1B", so the result is "0A-1B".
                mac.Append(String.Format("{0}{1}{2:X}", (i > 0 ? "-":""), (addr[i] < 16 ? "0": ""), addr[i]));
            }
            PhysicalAddress = mac.ToString();

            Index = adapterInfo.IfIndex;

            // Only the first IPv4 and the first IPv6 unicast address fill IpAddress and
            // IpV6Address. Every later address, of any family, is appended to OtherIPAddresses.
            PIP_ADAPTER_UNICAST_ADDRESS pAddress = adapterInfo.FirstUnicastAddress;
            while(pAddress != null) {
                if(IpAddress.Length == 0 && pAddress.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork) {
                    IpAddress = pAddress.Address.ToString();
                    // LeaseExpires is set from whichever of the first IPv4 or first IPv6 entry
                    // comes later in the list, measured from the current local time.
                    LeaseExpires = DateTime.Now.AddSeconds(pAddress.LeaseLifetime).ToString();
                    IP_ADAPTER_PREFIX prefix = adapterInfo.FirstPrefix;
                    while(prefix != null) {
                        // The mask comes from the unicast entry's on-link prefix length once a
                        // prefix entry prints the same as IpAddress. If several prefixes match,
                        // the last one wins. Any exception leaves SubnetMask empty.
                        if(prefix.Address.ToString().Equals(IpAddress)) {
                            try {
                                int mask = 0;
                                CIPHlpAPI.ConvertLengthToIpv4Mask(pAddress.OnLinkPrefixLength, ref mask);
                                SubnetMask = new System.Net.IPAddress((long)mask).ToString();
                            } catch (Exception) { }
                        }
                        prefix = prefix.Next;
                    }
                } else if(IpV6Address.Length == 0 && pAddress.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6) {
                    IpV6Address = pAddress.Address.ToString();
                    LeaseExpires = DateTime.Now.AddSeconds(pAddress.LeaseLifetime).ToString();
                } else {
                    if(OtherIPAddresses.Length > 0) { OtherIPAddresses = OtherIPAddresses + " "; }
                    OtherIPAddresses = OtherIPAddresses + pAddress.Address.ToString();
                }
                pAddress = pAddress.Next; 
            }

            // Bit value 4 of Flags is read as the DHCP-enabled flag.
            DhcpEnabled = ((adapterInfo.Flags & 4) == 4);
            
            if(adapterInfo.Dhcpv4Server != null) {
                DhcpServers = adapterInfo.Dhcpv4Server.ToString();
            }

            PIP_ADAPTER_DNS_SERVER_ADDRESS pDnsServer = adapterInfo.FirstDnsServerAddress;
            while(pDnsServer != null) {
                if(DnsServers.Length > 0) {
                    DnsServers = DnsServers + " ";
                }
                DnsServers = DnsServers + pDnsServer.Address.ToString();
                pDnsServer = pDnsServer.Next;
            }

            // Only the first two WINS list entries are kept; any further entries are ignored.
            UsesWINS = (adapterInfo.FirstWinsServerAddress != null);
            if(UsesWINS) {
                PrimaryWINSServer = adapterInfo.FirstWinsServerAddress.Address.ToString();
                if(adapterInfo.FirstWinsServerAddress.Next != null) {
                    SecondaryWINSServer = adapterInfo.FirstWinsServerAddress.Next.Address.ToString();
                }
            }

            PIP_ADAPTER_GATEWAY_ADDRESS pGateway = adapterInfo.FirstGatewayAddress;
            while(pGateway != null) {
                if(Gateways.Length > 0) {
                    Gateways = Gateways + " ";
                }
                Gateways = Gateways + pGateway.Address.ToString();
                pGateway = pGateway.Next;
            }
            ZoneId = adapterInfo.ZoneIndices[1];
        }

        private void ParseAdapterInfo(IP_ADAPTER_INFO adapterInfo) {

            AdapterName = adapterInfo.AdapterName;
            ComboIndex = adapterInfo.ComboIndex;
            AdapterType = adapterInfo.AdapterType;
            Description = adapterInfo.Description;

            byte[] addr = adapterInfo.Address;
            System.Text.StringBuilder mac = new System.Text.StringBuilder();
            for(int i = 0; i < adapterInfo.AddressLength; i++) {
                mac.Append(String.Format("{0}{1}{2:X}", (i > 0 ? "-":""), (addr[i] < 16 ? "0": ""), addr[i]));
            }
            PhysicalAddress = mac.ToString();

            Index = adapterInfo.Index;

            DhcpEnabled = adapterInfo.DhcpEnabled;
            
            // Only the head of the address list feeds IpAddress and SubnetMask. The whole list,
            // starting from that same head, is handed to BuildIPAddressList.
            IP_ADDR_STRING address = adapterInfo.IpAddressList;
            if(address != null) {
                if(address.IpAddress != null) {
                    IpAddress = address.IpAddress.Str;
                }
                if(address.IpMask != null) {
                    SubnetMask = address.IpMask.Str;
                }
                OtherIPAddresses = CIPHlpAPI.BuildIPAddressList(address, false);
            }

            Gateways = CIPHlpAPI.BuildIPAddressList(adapterInfo.GatewayList);
            DhcpServers = CIPHlpAPI.BuildIPAddressList(adapterInfo.DhcpServer);

            // If the per-adapter query throws, DNS servers fall back to the machine-wide network
            // parameters, joined with one space.
            try {
                IP_PER_ADAPTER_INFO perAdapterInfo = new IP_PER_ADAPTER_INFO(Index);
                DnsServers = CIPHlpAPI.BuildIPAddressList(perAdapterInfo.DnsServerList);
            } catch (Exception) {
                NetworkParameters netParams = CIPHlpAPI.GetNetworkParams();
                DnsServers = netParams.dnsServer + " " + netParams.otherDNSServers;
            }

            UsesWINS = adapterInfo.HaveWins;
            if(adapterInfo.HaveWins) {
                if(adapterInfo.PrimaryWinsServer != null) {
                    PrimaryWINSServer = adapterInfo.PrimaryWinsServer.IpAddress.Str;
                }
                if(adapterInfo.SecondaryWinsServer != null) {
                    SecondaryWINSServer = adapterInfo.SecondaryWinsServer.IpAddress.Str;
                }
            }

            LeaseObtained = adapterInfo.LeaseObtained.ToString();
            LeaseExpires = adapterInfo.LeaseExpires.ToString();
        }

    }

}

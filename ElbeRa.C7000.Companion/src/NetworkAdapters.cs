/*
 * Lists the machine's IPv4 addresses as adapter entries and decides whether a chosen entry can
 * serve the local network. Discover builds and sorts the entries. IsUsableForLan later checks an
 * entry's stored status and address text, so both depend on the status text "Up" produced by the
 * enum's ToString.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace ElbeRa.C7000.Companion
{
    internal static class NetworkAdapters
    {
        internal static bool IsUsableForLan(NetworkAdapterChoice choice)
        {
            if (choice == null || !string.Equals(choice.OperationalStatus, "Up", StringComparison.OrdinalIgnoreCase))
                return false;

            IPAddress address;
            return IPAddress.TryParse(choice.IPv4Address, out address)
                && address.AddressFamily == AddressFamily.InterNetwork
                && !IPAddress.IsLoopback(address)
                && !address.Equals(IPAddress.Any);
        }

        public static List<NetworkAdapterChoice> Discover()
        {
            var choices = new List<NetworkAdapterChoice>();

            // An adapter with two IPv4 addresses yields two entries sharing one Id, and an adapter
            // whose IP properties cannot be read is skipped.
            foreach (NetworkInterface adapter in NetworkInterface.GetAllNetworkInterfaces())
            {
                IPInterfaceProperties properties;
                try { properties = adapter.GetIPProperties(); }
                catch (NetworkInformationException) { continue; }

                foreach (UnicastIPAddressInformation address in properties.UnicastAddresses)
                {
                    if (address.Address.AddressFamily != AddressFamily.InterNetwork || IPAddress.IsLoopback(address.Address))
                        continue;

                    choices.Add(new NetworkAdapterChoice
                    {
                        Id = adapter.Id,
                        Name = string.IsNullOrWhiteSpace(adapter.Name) ? adapter.Description : adapter.Name,
                        Description = adapter.Description,
                        InterfaceType = adapter.NetworkInterfaceType.ToString(),
                        OperationalStatus = adapter.OperationalStatus.ToString(),
                        IPv4Address = address.Address.ToString()
                    });
                }
            }

            return choices
                .OrderBy(choice => string.Equals(choice.OperationalStatus, "Up", StringComparison.OrdinalIgnoreCase) ? 0 : 1)
                .ThenBy(choice => choice.Name, StringComparer.OrdinalIgnoreCase)
                .ThenBy(choice => choice.IPv4Address, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }
    }
}

#!/usr/bin/env bash
# Stand-in for a Windows host with IIS: writes into Mono's emulated registry (HKLM under
# $MONO_REGISTRY_PATH when set, else /etc/mono/registry) the values that the installer's
# prerequisite checks read: IIS 10 with its ASP.NET 4.5 and static content components, ASP.NET 4.0
# whose DllFullPath exists (Mono's System.Web.dll) and .NET Framework 4.8.
set -eu
hklm="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine"

# key PATH 'name type value'... : Mono keeps each key as a lower-case folder with its values.xml.
key() {
    local dir="$hklm/${1,,}"
    shift
    mkdir -p "$dir"
    {
        echo "<values>"
        for value in "$@"; do
            read -r name type data <<< "$value"
            echo "<value name=\"$name\" type=\"$type\">$data</value>"
        done
        echo "</values>"
    } > "$dir/values.xml"
}

key "software/microsoft/InetStp" "MajorVersion int 10"
key "software/microsoft/InetStp/Components" "ASPNET45 int 1" "StaticContent int 1"
key "software/microsoft/ASP.NET/4.0.30319.0" "DllFullPath string /usr/lib/mono/4.5/System.Web.dll"
key "software/microsoft/NET Framework Setup/NDP/v4/Full" "Release int 528040"

#!/usr/bin/env bash
# Makes a NuGet folder feed for the installer's /r: switch: the service stand-in
# (stubs/FlexyGoService) packed as SERVICE_ID with its exe under content/SERVICE_ID.exe, and
# packages of APP_ID at each VERSION given. A package is a zip holding its .nuspec and content.
# usage: stubs/make-feed.sh FEED_FOLDER SERVICE_ID APP_ID VERSION...
set -euo pipefail
feed=$(mkdir -p "$1" && cd "$1" && pwd)
service=$2
app=$3
shift 3
here=$(cd "$(dirname "$0")" && pwd)
work=$(mktemp -d)
trap 'rm -rf "$work"' EXIT

# pack ID VERSION: the package of what stands in $work/ID.VERSION
pack() {
    local dir="$work/$1.$2"
    mkdir -p "$dir"
    cat > "$dir/$1.nuspec" <<NUSPEC
<?xml version="1.0" encoding="utf-8"?>
<package xmlns="http://schemas.microsoft.com/packaging/2013/05/nuspec.xsd">
  <metadata><id>$1</id><version>$2</version><authors>stubs</authors><description>$1 $2</description></metadata>
</package>
NUSPEC
    rm -f "$feed/$1.$2.nupkg"
    (cd "$dir" && zip -qr "$feed/$1.$2.nupkg" .)
}

dotnet build "$here/FlexyGoService/FlexyGoService.vbproj" -nologo -v q -p:AssemblyName="$service" -o "$work/$service.1.0.0/content"
pack "$service" 1.0.0
for version in "$@"; do
    pack "$app" "$version"
done

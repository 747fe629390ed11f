#!/usr/bin/env bash
# Packs the empty stand-in package Silk.NET.WebGPU.Extensions.WGPU 2.23.0 (see the .nuspec beside
# this script) into silk.net.webgpu.extensions.wgpu.2.23.0.nupkg in this folder, the local feed
# that nuget.config names. The package has no assemblies: lib/net10.0/_._ only.
# Run it again after changing the nuspec; the .nupkg is kept in the repository as well.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
id=Silk.NET.WebGPU.Extensions.WGPU
version=2.23.0
out="$here/$(echo "$id" | tr 'A-Z' 'a-z').$version.nupkg"
work="$(mktemp -d)"
trap 'rm -rf "$work"' EXIT
mkdir -p "$work/lib/net10.0"
: > "$work/lib/net10.0/_._"
cp "$here/$id.nuspec" "$work/$id.nuspec"
# Fixed time stamps keep the archive the same from one run to the next.
find "$work" -exec touch -d '2000-01-01 00:00:00' {} +
rm -f "$out"
(cd "$work" && zip -q -X -D "$out" "$id.nuspec" "lib/net10.0/_._")
echo "packed $out"

#!/bin/sh
# Registers the stand-ins in Mono's registry (kept in files under /etc/mono/registry):
# HKLM\SOFTWARE\ESRI\ArcGIS RealVersion, so the program finds the ArcObjects stand-in installed.
set -e
here=$(cd "$(dirname "$0")" && pwd)
reg=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software
write_value() { # key-folder name value
  mkdir -p "$reg/$1"
  printf '<values>\n<value name="%s"\ntype="string">%s</value>\n</values>\n' "$2" "$3" > "$reg/$1/values.xml"
}
write_value esri/arcgis RealVersion "10.8"

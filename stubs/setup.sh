#!/bin/sh
# Registers the stand-ins in Mono's registry (kept in files under /etc/mono/registry):
# HKLM\SOFTWARE\ESRI\ArcGIS RealVersion, so the program finds the ArcObjects stand-in installed;
# HKLM\SOFTWARE\R-core\R InstallPath -> stubs/R, so it finds R (stubs/R/bin/Rscript.exe) at start.
# Installs the CircStats stand-in (stubs/R/CircStats) into R's library unless one is installed.
set -e
here=$(cd "$(dirname "$0")" && pwd)
reg=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software
write_value() { # key-folder name value
  mkdir -p "$reg/$1"
  printf '<values>\n<value name="%s"\ntype="string">%s</value>\n</values>\n' "$2" "$3" > "$reg/$1/values.xml"
}
write_value esri/arcgis RealVersion "10.8"
write_value r-core/r InstallPath "$here/R"
Rscript -e 'quit(status = !nzchar(system.file(package = "CircStats")))' >/dev/null 2>&1 ||
  R CMD INSTALL "$here/R/CircStats" >/dev/null

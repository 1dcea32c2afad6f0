#!/bin/bash
# Stand-in for the Eagle-Bear update site and install media: builds the menu-system stand-in
# (stubs/DeviceSelector) and packs it with the packer stand-in (stubs/Packer).
#   stubs/update-site.sh site      DeviceSelector.enc where TeldaVik downloads it from (job 5)
#   stubs/update-site.sh programs  DeviceSelector.exe in Programs/ beside TeldaVik.exe (job 4)
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build stubs/Packer -v q -nologo
dotnet build stubs/DeviceSelector -v q -nologo
MENU=stubs/DeviceSelector/bin/Debug/net48/DeviceSelector.exe
case "${1:-site}" in
  site)
    # BrandUpdateWebSite has no scheme: it is a path below the working folder (CommonApplicationData is /usr/share on Mono).
    SITE="/usr/share/Galtenix Electric Company/Eagle-Bear/www.galtenixelectric.example/technical-support/technical-support-downloads/Updates"
    mkdir -p "$SITE"
    PACK=(mono stubs/Packer/bin/Debug/net48/Packer.exe "$MENU" "$SITE/DeviceSelector.enc")
    if [ -n "${DISPLAY:-}" ]; then "${PACK[@]}"; else xvfb-run -a "${PACK[@]}"; fi
    echo "packed into $SITE/DeviceSelector.enc" ;;
  programs)
    mkdir -p src/bin/Debug/net48/Programs
    cp "$MENU" src/bin/Debug/net48/Programs/
    echo "copied into src/bin/Debug/net48/Programs/" ;;
  *)
    echo "usage: $0 [site|programs]" >&2
    exit 2 ;;
esac

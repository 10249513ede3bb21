#!/usr/bin/env bash
# Starts EvleMex here as it starts on a Configuration Manager site server, against the stand-ins
# in stubs/ (README.md, "Stand-ins"). Builds if needed, lays out run/ (install folder, site
# folder, client logs, Mono registry, site data, stand-ins), then, inside a private network
# namespace where this machine's name resolves to loopback, starts the stand-in servers and runs
#   MONO_IOMAP=all mono EvleMex.exe /XML"<file>"
# on the display, or under Xvfb where there is none. Arguments go to EvleMex.exe; without any,
# /XML"run/install/EvleMex.xml". Set EVLEMEX_RUN to lay out elsewhere. After a run:
#   mono run/stubs/ReportServer.exe --list run/reportserver   (the reporting point's catalog)
#   mono run/stubs/SqlServer.exe --list run/sqlserver         (the site database's objects)
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run="${EVLEMEX_RUN:-$here/run}"
export MONO_REGISTRY_PATH="$run/registry" EVLEMEX_SITE_DATA="$run/site.xml" MONO_IOMAP=all

if [ "${1:-}" = "--in-netns" ]; then
  shift
  ip link set lo up
  # Windows' own font, as Mono has none, and the desktop's file associations (stubs/Desktop).
  export FONTCONFIG_FILE="$here/stubs/Desktop/fonts.conf" XDG_DATA_HOME="$here/stubs/Desktop" XDG_CONFIG_HOME="$here/stubs/Desktop"
  trap 'kill $(jobs -p) 2> /dev/null' EXIT
  mono "$run/stubs/ReportServer.exe" --data "$run/reportserver" --site PS1 > "$run/reportserver.log" 2>&1 &
  mono "$run/stubs/SqlServer.exe" --data "$run/sqlserver" > "$run/sqlserver.log" 2>&1 &
  . "$here/stubs/SqlServer/kerberos.sh" "$run/krb5"
  cd "$run/install"
  # A Windows path (backslashes, which MONO_IOMAP maps): the command line reader ends a value at "/".
  xml="$run/install/EvleMex.xml"
  [ $# -gt 0 ] || set -- "/XML\"${xml//\//\\}\""
  display=(); [ -n "${DISPLAY:-}" ] || display=(xvfb-run -a)
  "${display[@]}" mono EvleMex.exe "$@"
  exit
fi

cd "$here"
dotnet build src/EvleMex.vbproj -nologo -v q
dotnet build stubs/System.Management/System.Management.vbproj -nologo -v q
dotnet build stubs/ReportServer/ReportServer.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q

rm -rf "$run"
mkdir -p "$run/install" "$run/site/inboxes/clifiles.src/hinv" "$run/client/logs" "$run/stubs" "$run/sqlserver"
cp -r src/bin/Debug/net48/. "$run/install/"
cp stubs/System.Management/bin/Debug/net48/{System.Management,SmsProvider}.dll "$run/install/"
cp stubs/ReportServer/bin/Debug/net48/ReportServer.exe stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$run/stubs/"
cp stubs/SqlServer/CM_PS1.xml "$run/sqlserver/"
cp stubs/SmsProvider/site.xml "$run/site.xml"
cp stubs/SiteServer/hinv/*.mof "$run/site/inboxes/clifiles.src/hinv/"

# Mono's registry: one folder a key (in lower case), its values in values.xml.
regvalues() { # key path, then name type value triples
  local dir="$MONO_REGISTRY_PATH/LocalMachine/$(echo "$1" | tr 'A-Z' 'a-z')"; shift
  mkdir -p "$dir"
  { echo "<values>"
    while [ $# -gt 0 ]; do echo "<value name=\"$1\" type=\"$2\">$3</value>"; shift 3; done
    echo "</values>"; } > "$dir/values.xml"
}
regvalues "software/microsoft/sms/setup" "Type" int 1 "Installation Directory" string "$run/site"
regvalues "software/ralrato/custom_setup" "File_Location" string "$run/install/"
regvalues "software/microsoft/sms/client/configuration/client properties" "Local SMS Path" string "$run/client/"
regvalues "software/microsoft/microsoft sql server/pbirs" "Version" string "15.0"

exec unshare -n "$0" --in-netns "$@"

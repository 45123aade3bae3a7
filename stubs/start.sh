# The start: lays out a run folder (default: a new one) for a site description (default: the example
# site.xml beside this script), sets the site-server registry value from its Type, brings up the
# local KDC and the stand-in servers, runs Uninstall.exe there under Mono and shows its log. A run
# folder's own ESSetup.xml stays; the stand-ins save what remains in its site.xml.
# Usage: bash stubs/start.sh [SITE.xml [RUN_FOLDER]]
set -eu
here=$(dirname "$(readlink -f "$0")")
site=$(readlink -f "${1:-$here/site.xml}") run=${2:-$(mktemp -d)}
mkdir -p "$run" && cd "$run" && echo "Run folder: $PWD"
cp "$here/../src/bin/Debug/net48/Uninstall.exe" "$here/bin/Debug/net48/Stubs.exe" .
[ -f ESSetup.xml ] || cp "$here/../src/bin/Debug/net48/ESSetup.xml" .
[ "$site" -ef site.xml ] || cp "$site" site.xml
export MONO_REGISTRY_PATH=$PWD/registry MONO_IOMAP=all
type=$(sed -n 's/.*<Site [^>]*Type="\([0-9]*\)".*/\1/p' site.xml)
if [ -n "$type" ]; then
  mkdir -p registry/LocalMachine/software/microsoft/sms/setup
  echo "<values><value name=\"Type\" type=\"int\">$type</value></values>" > registry/LocalMachine/software/microsoft/sms/setup/values.xml
fi
. "$here/kdc.sh"
mono Stubs.exe > stubs.out 2>&1 & stubs=$!
trap 'kill $stubs' EXIT
until grep -q Listening stubs.out; do kill -0 $stubs || { cat stubs.out; exit 1; }; sleep 0.2; done
rc=0; mono Uninstall.exe || rc=$?
cat Uninstall.log
exit $rc

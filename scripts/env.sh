# Sourced by test.sh and start.sh: the Mono environment every program and test runs in (shared/DESIGN.md).
SUITE_ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
export SUITE_ROOT
export MONO_IOMAP=all
# The registry seed (registry/) copied to a writable place; the programs read and write it there.
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-/tmp/lora-suite/registry}
if [ ! -d "$MONO_REGISTRY_PATH/LocalMachine" ]; then
  mkdir -p "$MONO_REGISTRY_PATH" && cp -r "$SUITE_ROOT/registry/." "$MONO_REGISTRY_PATH/"
fi
# Windows time-zone ids the code names, met by zoneinfo entries of that name.
if [ ! -e "/usr/share/zoneinfo/Pacific Standard Time" ] && [ -w /usr/share/zoneinfo ]; then
  ln -s America/Los_Angeles "/usr/share/zoneinfo/Pacific Standard Time"
fi

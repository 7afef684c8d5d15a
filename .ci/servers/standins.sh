#!/usr/bin/env bash
# The stand-ins for the services that cannot be reached (see stubs/StandIns).
exec bash "$(dirname "$0")/../../stubs/standins.sh" "$@"

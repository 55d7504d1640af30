#!/bin/bash
# Start environment for every program and for the tests: sets what Mono needs here, then runs the
# command given. Usage: stubs/env.sh <command> [args...]
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export MONO_IOMAP=all
export LANG=en_US.UTF-8
exec "$@"

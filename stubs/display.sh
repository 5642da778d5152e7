#!/usr/bin/env bash
# Runs the command given on the display, or, where there is none, under Xvfb with Debian's openbox
# managing the windows, as on a desktop: Mono activates a shown form only under a window manager.
# The command starts once openbox has started; openbox ends with it.
[ -n "$DISPLAY" ] && exec "$@"
exec xvfb-run -a bash -c 'ready=$(mktemp -u); openbox --startup "touch $ready" &
  while kill -0 $! 2>/dev/null && [ ! -e "$ready" ]; do sleep 0.1; done; rm -f "$ready"
  "$@"; status=$?; kill $!; wait; exit $status' - "$@"

#!/usr/bin/env bash
# Answers the save dialog as a user would under Xvfb: types the path ($1) and presses Enter, then
# closes the error box that shows when the saved file cannot be opened. xdotool's search ends in an
# X error when a window closes while it walks the tree, so such a search is tried again; a dialog
# still open after three answers is cancelled, so that a test fails and never hangs.
search() {
  for i in 1 2 3 4 5; do
    out=$(xdotool search --onlyvisible --name "^$1\$" 2>&1)
    case $out in
      *"X Error"*) sleep 0.1 ;;
      *) w=$(grep -m1 -x '[0-9]\+' <<< "$out"); [ -n "$w" ]; return ;;
    esac
  done
  return 1
}
answer() {
  for i in $(seq 100); do search "$1" && break; sleep 0.2; done
  [ -n "$w" ] || return 1
  for try in 1 2 3; do
    sleep 0.5
    timeout 5 xdotool windowfocus --sync "$w" 2> /dev/null
    if [ -n "$2" ]; then xdotool key End shift+Home; xdotool type --delay 5 "$2"; fi
    xdotool key Return
    sleep 1
    search "$1" || return 0
  done
  xdotool key Escape
}
answer 'Save As' "$1" && answer MSW-Error ''

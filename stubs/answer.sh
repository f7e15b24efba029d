# Stands in for the person at the screen: clicks OK on each message box that shows on $DISPLAY
# (run it under Xvfb), first writing a line for it to the file named as the first argument.
while sleep 0.5; do
  for w in $(xdotool search --onlyvisible --name '^OK$' 2>/dev/null); do
    echo "answered a message box" >> "$1"
    xdotool mousemove --window "$w" 5 5 click 1
  done
done

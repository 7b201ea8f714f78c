#!/bin/sh
# Makes (up) or removes (down) the two network namespaces a run uses, so that LAN discovery
# broadcasts and SSDP multicast never reach the machine's own network. It stands in for the
# LAN between this PC and its router:
#   ellefen-app     the program's side: 10.77.0.2/24 on veth ellefen-app0, default route and
#                   multicast route via the router's side
#   ellefen-router  the router's side: 10.77.0.1/24 on veth ellefen-rt0, where the agent and
#                   gateway stand-ins run
# Needs root. Usage: netns.sh up | down
APP=ellefen-app
ROUTER=ellefen-router
down() {
    ip netns del "$APP" 2>/dev/null
    ip netns del "$ROUTER" 2>/dev/null
    true
}
case "$1" in
up)
    down
    set -e
    ip netns add "$APP"
    ip netns add "$ROUTER"
    ip link add ellefen-app0 netns "$APP" type veth peer name ellefen-rt0 netns "$ROUTER"
    ip -n "$APP" addr add 10.77.0.2/24 brd + dev ellefen-app0
    ip -n "$ROUTER" addr add 10.77.0.1/24 brd + dev ellefen-rt0
    for ns in "$APP" "$ROUTER"; do ip -n "$ns" link set lo up; done
    ip -n "$APP" link set ellefen-app0 up
    ip -n "$ROUTER" link set ellefen-rt0 up
    ip -n "$APP" route add default via 10.77.0.1
    ip -n "$APP" route add 224.0.0.0/4 dev ellefen-app0
    ip -n "$ROUTER" route add 224.0.0.0/4 dev ellefen-rt0
    # The router has no uplink: it answers packets for other networks (DNS, outside hosts) with
    # ICMP unreachable at once, unthrottled, so they fail at once instead of timing out.
    ip netns exec "$ROUTER" sh -c 'echo 1 >/proc/sys/net/ipv4/ip_forward; echo 0 >/proc/sys/net/ipv4/icmp_ratelimit'
    ;;
down)
    down
    ;;
*)
    echo "usage: $0 up|down" >&2
    exit 2
    ;;
esac

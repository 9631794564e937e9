#!/bin/bash
# Runs the command given inside a network namespace of its own: lo up and a veth pair
# (10.77.0.1/24, 10.77.0.2/24), so ElveNix's subnet broadcasts never reach this machine's LAN.
exec unshare -n bash -c '
  ip link set lo up
  ip link add veth0 type veth peer name veth1
  ip addr add 10.77.0.1/24 dev veth0 && ip addr add 10.77.0.2/24 dev veth1
  ip link set veth0 up && ip link set veth1 up
  exec "$@"' netns "$@"

#!/usr/bin/env bash
# Stand-in for a real drive: makes a drive image for stubs/libkernel32.so to serve (E.img is drive E:).
# Usage: make-drive.sh [--ntfs] [--size MB] IMAGE FILE... [--deleted FILE...]
# Files are copied in the order given; those after --deleted are copied and then deleted, so their
# bytes stay in free clusters. FAT (mkfs.fat picks FAT12, 16 or 32 by size, mtools copy) or NTFS (mkntfs, ntfs-3g).
set -euo pipefail
fs=fat size=16
while [ $# -gt 0 ]; do
  case "$1" in
    --ntfs) fs=ntfs; shift ;;
    --size) size=$2; shift 2 ;;
    *) break ;;
  esac
done
image=$1; shift
kept=() deleted=() now=kept
for f in "$@"; do
  if [ "$f" = --deleted ]; then now=deleted; continue; fi
  if [ $now = kept ]; then kept+=("$f"); else deleted+=("$f"); fi
done
rm -f "$image"
truncate -s "${size}M" "$image"
if [ $fs = fat ]; then
  mkfs.fat "$image" >/dev/null
  for f in "${kept[@]}" "${deleted[@]}"; do mcopy -i "$image" "$f" ::/; done
  for f in "${deleted[@]}"; do mdel -i "$image" "::/$(basename "$f")"; done
else
  mkntfs -F -Q "$image" >/dev/null 2>&1
  mnt=$(mktemp -d)
  ntfs-3g "$image" "$mnt"
  for f in "${kept[@]}" "${deleted[@]}"; do cp "$f" "$mnt/"; done
  for f in "${deleted[@]}"; do rm "$mnt/$(basename "$f")"; done
  umount "$mnt" && rmdir "$mnt"
fi

/* Stands in for the vertical timeline's script, which no registry serves. The timeline tag (TextHandler.vb) links it
   for a page whose text holds the timeline's markup (#cd-timeline > .cd-timeline-block): the blocks show as they are,
   without the original's reveal on scroll. */
